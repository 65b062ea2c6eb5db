' Shows the entry assembly's version and the Info of every loaded plugin, and opens a PluginInfo
' dialog for a double-clicked plugin.
Imports Mirinex.Util.Media.MuteForSkype

Public Class About

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub About_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.lbVersion.Text = System.Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString
        Me.listbPlugins.Items.Clear()

        For Each i As Extension.IMuter In Tray.PluginManager.GetPlugins
            Me.listbPlugins.Items.Add(i.Info)
        Next

    End Sub

    Private Sub listbPlugins_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles listbPlugins.DoubleClick
        If Me.listbPlugins.SelectedIndex > -1 Then
            ' Each list item is a plugin's Info, so the selection casts back to
            ' Extension.PluginInfo; the dialog is disposed once closed.
            Dim info As Extension.PluginInfo = CType(Me.listbPlugins.SelectedItem, Extension.PluginInfo)
            Dim PluginInfoDlg As New PluginInfo(info)
            PluginInfoDlg.ShowDialog(Me)
            PluginInfoDlg.Dispose()
        End If

    End Sub

End Class
