using System;
using System.Runtime.InteropServices; 
using Mirinex.Util.Media.MuteForSkype.Extension;

namespace Mirinex.Util.Skype.Plugin.WinAmp_RemoteControl
{

	#region class WinAmp
	/// <summary>
	/// Contains basic remote controls for WinAmp and Sonique: play and stop.
	/// </summary>
	public class WinAmp : IMuter
	{
		// player commands (constants)
		private const int W2_PREV=40044;
		/// <summary>
		/// These values are sent as the wParam of WM_COMMAND to a "Winamp v1.x" window.
		/// </summary>
		private const int W2_PLAY=40045;
		private const int W2_PAUSE=40046;
		private const int W2_STOP=40047;
		private const int W2_NEXT=40048;
		private const int W2_FILEPLAY=40029;
		private const int W2_ISPLAYING=104;
		private const int W2_OUTPUTTIME=105;
		private const int W2_JUMPTOTIME=106;
		private const int W2_SETPLAYLISTPOS=121;
		private const int W2_GETLISTLENGTH=124;
		private const int W2_GETLISTPOS=125;
		private const int W2_GETINFO=126;

		private const char W3_PREV='z';
		private const char W3_PLAY='x';
		private const char W3_PAUSE='c';
		private const char W3_STOP='v';
		private const char W3_NEXT='b';
		private const char W3_FILEPLAY='l';

		private const char S1_PREV='z';
		private const char S1_PLAY='x';
		private const char S1_PAUSE='c';
		private const char S1_STOP='v';
		private const char S1_NEXT='b';
		private const char S1_FILEPLAY='l';

		// variables
		private int iHandle;
		/// <summary>
		/// Holds 0 when no player is found, 2 for "Winamp v1.x", 3 for "Studio" and 4 for Sonique.
		/// StartPlayer and MutePlayer choose how to send commands by this value.
		/// </summary>
		private int playerID;

		/// <summary>
		/// This methods will attempt to start a player.
		/// </summary>
		public void StartPlayer() {
			
			SetWMPHandle();

			// we search only for player with class name "WinAmp v1.x" and class name "Studio" => WinAmp 2.x, WinAmp 3.x or Sonique
			if (bIsConnected == true) {
	
				// send command to WinAmp
				if ( playerID == 2 ) Win32.SendMessage(iHandle, Win32.WM_COMMAND, W2_PLAY, 0);

				// send command to WinAmp (long keyboard keys)
				if ( playerID == 3 ) Win32.SendW3Key(iHandle, Win32.W3_PLAY);

				// send command to Sonique (long keyboard keys)
				if ( playerID == 4 ) Win32.SendW3Key(iHandle, Win32.W3_PLAY);

			}

		}
        
		/// <summary>
		/// This methods will attempt to mute a player. A 'mute' means stop the player resp. don't play any song.
		/// </summary>
		public void MutePlayer() {
			
			SetWMPHandle();

			// we search only for player with class name "WinAmp v1.x" and class name "Studio" => WinAmp 2.x, WinAmp 3.x or Sonique
			if (bIsConnected == true) {
	
				// send command to WinAmp
				if ( playerID == 2 ) Win32.SendMessage(iHandle, Win32.WM_COMMAND, W2_STOP, 0);

				// send command to WinAmp (long keyboard keys)
				if ( playerID == 3 ) Win32.SendW3Key(iHandle, W3_STOP);

				// send command to Sonique (long keyboard keys)
				if ( playerID == 4 ) Win32.SendW3Key(iHandle, W3_STOP);

			}

		}

		#region Implementation of IMuter

	    /// <summary>
	    /// IMuter implementation
	    /// </summary>
	    public void Configure(System.Windows.Forms.IWin32Window parent)
	    {
	    }
        
	    /// <summary>
	    /// IMuter implementation : Player information
	    /// </summary>
	    public PluginInfo Info
	    {
	        get
	        {
	            // A new PluginInfo is built on each get. Its version is read from the executing
	            // assembly.
	            var info = new PluginInfo();
		
	            info.Copyright      = "(c) 2005 Mirinex. John Doe.";
	            info.MoreInfoText   = "";
	            info.URL            = "http://blog.author.example/";
	            info.Version        = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
	            info.FriendlyName   = "Mute for Winamp & Sonique";
	            return info;
	        }
	    }
        
	    /// <summary>
	    /// This flag is set only by SetWMPHandle. It stays false until StartPlayer or MutePlayer
	    /// has run, and after that it shows the result of the most recent search.
	    /// </summary>
	    private bool bIsConnected = false;
	    /// <summary>
	    /// IMuter implementation
	    /// </summary>
	    public bool IsPlayerConnected
	    {
	        get
	        {
	            return bIsConnected;
	        }
	    }
        
		#endregion

		#region Private methods

		/// <summary>
		/// Looks for player windows by class name. Pass 0 to search for any player, or 2, 3 or 4
		/// for only that one. Sonique is checked first, then "Studio", then "Winamp v1.x", and the
		/// first match wins. When nothing is found, playerID is set to 0 and the method returns 0.
		/// </summary>
		private int FindPlayer(int wanted) {

			int result;

			// looking for Sonique
			if ( wanted == 0 || wanted == 4 ) {
				result = Win32.FindWindow("Sonique Window Class", null);
				if ( result != 0 ) { playerID=4; return result; }
			}
			// looking for WinAmp 3.x
			if ( wanted == 0 || wanted == 3 ) {
				result = Win32.FindWindow("Studio", null);
				if ( result != 0 ) { playerID=3; return result; }
			}
			// looking for WinAmp 1.x - 2.x
			if ( wanted == 0 || wanted == 2 ) {
				result = Win32.FindWindow("Winamp v1.x", null);
				if ( result != 0 ) { playerID=2; return result; }
			}

			playerID=0;
			return 0;
		}

		/// <summary>
		/// Runs a fresh search on every Start or Mute call, so a player opened or closed since the
		/// last call is picked up.
		/// </summary>
		private void SetWMPHandle() {

			iHandle=FindPlayer(0);
			if ( playerID == 0 ) bIsConnected = false;
			else bIsConnected = true;

		}

		#endregion
		
		#region Public properties

        public bool HasConfiguration
        {
            get { return false; }
        }

        public IMuter.PlayerStatusEnum PlayerStatus
        {
            // The status is always reported as Unknown, because this plug-in does not query the
            // player.
            get { return IMuter.PlayerStatusEnum.Unknown;}
        }
        #endregion

    }
	//******************** end of class WinAmp
	#endregion

	#region class Win32
	public class Win32
	{
		[DllImport("User32.dll")]
			public static extern int FindWindow(
			string strClassName, 
			string strWindowName 
			);
		[DllImport("User32.dll")] 
			public static extern int FindWindowEx(
			int hwndParent,
			int hwndChildAfter,
			string strClassName,
			string strWindowName
			);
		[DllImport("User32.dll")] 
			public static extern int SendMessage(
			int hWnd,
			int Msg, 
			int wParam, 
			[MarshalAs(UnmanagedType.LPStr)] string lParam 
			);
		
		// overload function definition
		[DllImport("User32.dll")] 
			public static extern int SendMessage(
			int hWnd,
			int Msg, 
			int wParam,
			int lParam
			);

		// translates a character into a virtual-key code
		[DllImport("user32.dll")]
			public extern static short VkKeyScan(char ch);
		
		[DllImport("user32.dll")]
			public extern static uint MapVirtualKey(uint uCode, uint uMapType);

		// Constants
		public const int WM_COMMAND=0x111;
		public const int WM_KEYDOWN=0x100;
		public const int WM_KEYUP=0x101;
		public const int WM_CHAR=0x102;

		/// <summary>
		/// StartPlayer sends these characters through SendW3Key to "Studio" and Sonique windows.
		/// </summary>
		public const char W3_PLAY='x';
		public const char W3_PAUSE='c';

		/// <summary>
		/// Simulates a real key press on the player window by sending key down, character and key
		/// up, in that order. The virtual-key code goes in wParam and the value from MapVirtualKey
		/// (map type 0) goes in lParam.
		/// </summary>
		public static void SendW3Key( int hwnd_winamp, char message ) {

			// Convert a character into a virtual-key code
			short result = VkKeyScan(message);
		
			uint scanCode = MapVirtualKey(Convert.ToUInt32(result), 0);  
			SendMessage(hwnd_winamp, WM_KEYDOWN, result, Convert.ToInt32(scanCode));
			SendMessage(hwnd_winamp, WM_CHAR, result, Convert.ToInt32(scanCode));
			SendMessage(hwnd_winamp, WM_KEYUP, result, Convert.ToInt32(scanCode));
		}

		~Win32() {
		}

	}
	#endregion

}
