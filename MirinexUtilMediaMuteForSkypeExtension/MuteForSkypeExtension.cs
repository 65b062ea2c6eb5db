using System;

using System.Windows.Forms;

namespace Mirinex.Util.Media.MuteForSkype.Extension
{
    /// <summary>
    /// Plugin information.
    /// </summary>
    public class PluginInfo
    {
        /// <summary>
        /// Plugin's name can be, for example, the name of the player that this plugin controls. 
        /// </summary>
        public string FriendlyName;
        /// <summary>
        /// Copyright information about the plugin.
        /// </summary>
        public string Copyright;
        /// <summary>
        /// Plugin's version.
        /// </summary>
        public Version Version;
        /// <summary>
        /// Url to the plugin's website. 
        /// </summary>
        public string URL;
        /// <summary>
        /// More Information... link text. 
        /// </summary>
        public string MoreInfoText;

        /// <summary>
        /// Version and MoreInfoText are not set here and stay null until a plugin assigns them; the
        /// other three start empty so callers never read null from them.
        /// </summary>
        public PluginInfo()
        {
            FriendlyName = "";
            Copyright = "";
            URL = "";
        }

        public override string ToString()
        {
            // Returns FriendlyName, which the constructor sets to an empty string rather than
            // null.
            return FriendlyName ;
        }               
    }

    public interface IMuter
    {
        PluginInfo Info { get ; }
        bool HasConfiguration { get ; }

        bool IsPlayerConnected { get ; }
        enum PlayerStatusEnum
        {
            /// <summary>
            /// Unknown is -1, outside the Muted (0) and Playing (1) pair, for a state that is
            /// neither.
            /// </summary>
            Unknown = -1,
            Playing = 1,
            Muted = 0
        }
        
        PlayerStatusEnum PlayerStatus { get ; }
        /// <summary>
        /// The parent window is the owner for the plugin's settings dialog.
        /// </summary>
        void Configure(IWin32Window parent);
        void MutePlayer();
        void StartPlayer();
        
    }

}
