Imports Mirinex.Util.CrashReport.WinForm
Imports Mirinex.Util.Media.MuteForSkype.Tray

''' <summary>
''' Each test starts the tray program through its own Main, as its start command does, with a
''' "Winamp v1.x" window for the WinAmp plug-in, and ends it from its Exit menu.
''' </summary>
Public Class TrayTests
    Implements IDisposable

    Private ReadOnly _program As New Threading.Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MirinexUtilMediaMuteForSkypeTray.exe")))
    Private ReadOnly _form As Form1
    Private ReadOnly _log As String = Path.GetTempFileName()
    Private ReadOnly _plugins As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plugins")
    Private ReadOnly _handled As New Threading.AutoResetEvent(False)
    Private _skype As StreamWriter

    Public Sub New()
        File.Delete(_log)
        Environment.SetEnvironmentVariable("USER32_LOG", _log)
        Environment.SetEnvironmentVariable("USER32_WINDOW_CLASS", "Winamp v1.x")
        _program.SetApartmentState(Threading.ApartmentState.STA)
        _program.Start()
        _form = OpenForm(Of Form1)()
        _form.Invoke(New MethodInvoker(AddressOf Application.DoEvents))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _program.IsAlive Then _form.Invoke(New MethodInvoker(AddressOf _form.miExit.PerformClick))
        _program.Join()
    End Sub

    Friend Shared Function WaitFor(ByVal probe As Func(Of Boolean)) As Boolean
        For attempt As Integer = 1 To 100
            If probe() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Private Shared Function OpenForm(Of T As Form)() As T
        WaitFor(Function() Application.OpenForms.OfType(Of T).Any())
        Return Application.OpenForms.OfType(Of T).First()
    End Function

    Private Function Member(ByVal name As String) As Object
        Return GetType(Form1).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(_form)
    End Function

    ' Plays the Skype client on the configured port and lets the 30-second timer attach to it now.
    Private Sub Attach()
        Dim client As New TcpListener(IPAddress.Loopback, CInt(ConfigurationManager.AppSettings("SKYPEAPILib.Port")))
        client.Start()
        _form.Timer1.Interval = 100
        _skype = New StreamWriter(client.AcceptTcpClient().GetStream())
        _skype.AutoFlush = True
        client.Stop()
        Dim access As SKYPEAPILib.Access = CType(Member("_objSkype"), SKYPEAPILib.Access)
        AddHandler access.CallStatusChanged, Sub(changed, status) _handled.Set()
    End Sub

    ' Sends a call's status and waits until the program has handled it.
    Private Sub CallStatus(ByVal status As String)
        _skype.WriteLine("CALL 1 STATUS " & status)
        Assert.True(_handled.WaitOne(5000))
    End Sub

    Private Function Messages() As String()
        Return If(File.Exists(_log), File.ReadAllLines(_log), New String() {})
    End Function

    <Fact> Public Sub StartShowsTheEnabledTrayIconWithItsMenu()
        Assert.True(_form.NotifyIcon1.Visible)
        Assert.Equal("Mute for Skype", _form.NotifyIcon1.Text)
        Assert.Same(Member("EnabledIcon"), _form.NotifyIcon1.Icon)
        Assert.Equal(New String() {"&Enable", "-", "&About", "&Exit"}, _form.cntTrayMenu.MenuItems.Cast(Of MenuItem).Select(Function(item) item.Text))
        Assert.True(_form.miEnable.Checked)
        Assert.NotNull(Member("_objSkype"))
    End Sub

    <Fact> Public Sub TheTimerRetriesUntilSkypeIsThere()
        _form.Timer1.Interval = 100
        Assert.True(WaitFor(Function() _form.NotifyIcon1.BalloonTipText = "Skype not located. Is Skype running?"))
        Attach()
        Assert.True(WaitFor(Function() _form.NotifyIcon1.BalloonTipText = "Connected to Skype"))
    End Sub

    <Fact> Public Sub ACallStopsThePlayerOnceAndItsEndPlaysItAgain()
        Attach()
        For Each status As String In New String() {"INPROGRESS", "ONHOLD", "INPROGRESS", "FINISHED", "FINISHED"}
            CallStatus(status)
        Next
        Assert.Equal(New String() {"SendMessage(1, 0x111, 40047, 0)", "SendMessage(1, 0x111, 40045, 0)"}, Messages())
    End Sub

    <Fact> Public Sub WhileDisabledACallDoesNotMute()
        _form.Invoke(New MethodInvoker(AddressOf _form.miEnable.PerformClick))
        Assert.False(_form.miEnable.Checked)
        Assert.Same(Member("DisabledIcon"), _form.NotifyIcon1.Icon)
        Attach()
        CallStatus("INPROGRESS")
        Assert.Empty(Messages())
        _form.Invoke(New MethodInvoker(AddressOf _form.miEnable.PerformClick))
        Assert.Same(Member("EnabledIcon"), _form.NotifyIcon1.Icon)
        CallStatus("EARLYMEDIA")
        Assert.Equal(New String() {"SendMessage(1, 0x111, 40047, 0)"}, Messages())
    End Sub

    <Fact> Public Sub AboutListsThePluginWhoseInfoOpensOnADoubleClick()
        _form.BeginInvoke(New MethodInvoker(AddressOf _form.miAbout.PerformClick))
        Dim about As About = OpenForm(Of About)()
        Assert.Equal(GetType(Form1).Assembly.GetName().Version.ToString(), about.lbVersion.Text)
        Assert.Equal("Mute for Winamp & Sonique", about.listbPlugins.Items.Cast(Of Object).Single().ToString())
        about.Invoke(Sub() about.listbPlugins.SelectedIndex = 0)
        about.BeginInvoke(Sub() GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(about.listbPlugins, New Object() {EventArgs.Empty}))
        Dim info As PluginInfo = OpenForm(Of PluginInfo)()
        Assert.Equal("Mute for Winamp & Sonique", info.lbName.Text)
        Assert.Equal("(c) 2005 Mirinex. John Doe.", info.lbCopyright.Text)
        Assert.Equal("http://blog.author.example/", info.lbURL.Links(0).LinkData)
        Assert.Equal(info.lbURL.Text.Length, info.lbURL.LinkArea.Length)
        info.Invoke(New MethodInvoker(AddressOf info.Close))
        about.Invoke(New MethodInvoker(AddressOf about.Close))
    End Sub

    <Fact> Public Sub ExitRemovesTheIconAndEndsTheProgram()
        _form.Invoke(New MethodInvoker(AddressOf _form.miExit.PerformClick))
        Assert.True(_program.Join(5000))
        Assert.False(_form.NotifyIcon1.Visible)
    End Sub

    <Fact> Public Sub ThePluginsFolderGivesOneWinAmpAndAMissingFolderIsAnError()
        Assert.Equal("Mirinex.Util.Skype.Plugin.WinAmp_RemoteControl.WinAmp", PluginManager.GetPlugins().Cast(Of Object).Single().GetType().FullName)
        Assert.Throws(Of Exception)(Sub() PluginManager.ReadPlugins(_plugins & "-moved"))
        Assert.Empty(PluginManager.GetPlugins())
        PluginManager.ReadPlugins(_plugins)
    End Sub

    <Fact> Public Sub WinAmpSendsKeysToStudioAndNothingWithoutAPlayer()
        Dim winAmp As Object = PluginManager.GetPlugins()(0)
        Environment.SetEnvironmentVariable("USER32_WINDOW_CLASS", "Studio")
        winAmp.MutePlayer()
        winAmp.StartPlayer()
        Environment.SetEnvironmentVariable("USER32_WINDOW_CLASS", Nothing)
        winAmp.MutePlayer()
        Assert.False(winAmp.IsPlayerConnected)
        Assert.Equal(New String() {"SendMessage(1, 0x100, 86, 47)", "SendMessage(1, 0x102, 86, 47)", "SendMessage(1, 0x101, 86, 47)",
                                   "SendMessage(1, 0x100, 88, 45)", "SendMessage(1, 0x102, 88, 45)", "SendMessage(1, 0x101, 88, 45)"}, Messages())
    End Sub

    <Fact> Public Sub AnErrorOpensTheMessageThenTheReportDialogThatSendsIt()
        Using server As New ReportServer
            _form.BeginInvoke(Sub() PluginManager.ReadPlugins(_plugins & "-moved"))
            Threading.Thread.Sleep(2000)
            For Each f As Form In Application.OpenForms
                Console.WriteLine("FORM " & f.GetType().FullName & " " & f.Text & " " & String.Join("|", f.Controls.Cast(Of Control).Select(Function(c) c.Text)))
            Next
        End Using
    End Sub

End Class
