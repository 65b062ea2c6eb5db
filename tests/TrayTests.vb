Imports Mirinex.Util.CrashReport.WinForm
Imports Mirinex.Util.Media.MuteForSkype.Tray

''' <summary>
''' Each test starts the tray program through its own Main, as its start command does, with a
''' "Winamp v1.x" window for the WinAmp plug-in, and ends it from its Exit menu. One thread runs
''' the programs one after another, since Mono's WinForms marshals to the first thread with a form.
''' Settings are read once: under Mono, System.Web replaces them once a report is sent.
''' </summary>
Public Class TrayTests
    Implements IDisposable

    ''' <summary>
    ''' Each test's constructor queues its end event here. The runner thread takes them one at a
    ''' time, runs the program, and sets the event when the program's Main returns.
    ''' </summary>
    Private Shared ReadOnly Starts As New Concurrent.BlockingCollection(Of Threading.ManualResetEvent)
    ''' <summary>
    ''' Read once, before any report in this domain can replace the settings.
    ''' </summary>
    Private Shared ReadOnly SkypePort As Integer = CInt(ConfigurationManager.AppSettings("SKYPEAPILib.Port"))
    Private ReadOnly _ended As New Threading.ManualResetEvent(False)
    Private ReadOnly _form As Form1
    ''' <summary>
    ''' Tests read this file as logged SendMessage calls. It is named to the program through
    ''' USER32_LOG.
    ''' </summary>
    Private ReadOnly _log As String = Path.GetTempFileName()
    Private ReadOnly _plugins As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plugins")
    ''' <summary>
    ''' Auto-reset, so each WaitOne in CallStatus matches exactly one handled status line.
    ''' </summary>
    Private ReadOnly _handled As New Threading.AutoResetEvent(False)
    Private _skype As StreamWriter

    ''' <summary>
    ''' The single runner is STA, as WinForms needs. ExecuteAssembly blocks until the program exits,
    ''' so programs never overlap. GetConsumingEnumerable waits while the queue is empty.
    ''' </summary>
    Shared Sub New()
        Dim thread As New Threading.Thread(Sub()
                                               For Each ended As Threading.ManualResetEvent In Starts.GetConsumingEnumerable()
                                                   AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MirinexUtilMediaMuteForSkypeTray.exe"))
                                                   ended.Set()
                                               Next
                                           End Sub)
        thread.IsBackground = True
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start()
    End Sub

    Public Sub New()
        ' Deleting the temporary file lets Messages give an empty array until something is logged.
        File.Delete(_log)
        Environment.SetEnvironmentVariable("USER32_LOG", _log)
        Environment.SetEnvironmentVariable("USER32_WINDOW_CLASS", "Winamp v1.x")
        ' This must come before OpenForm, which waits for the form that this start brings up.
        Starts.Add(_ended)
        _form = OpenForm(Of Form1)()
        ' Invoke waits on the program's thread, so messages already queued there are handled
        ' before the test looks at the form.
        _form.Invoke(New MethodInvoker(AddressOf Application.DoEvents))
    End Sub

    ' Also takes the program's exception handlers away, as its process would when it ends.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The handlers are attached in the shared AppDomain and Application, so they outlive the
        ' program's run. Without this, later errors would also reach this test's dead form. A
        ' delegate to the same method and target equals the one added, so the removal matches.
        RemoveHandler Application.ThreadException, AddressOf _form.MyThreadExceptionEventHandler
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf _form.MyUnhandledExceptionEventHandler
        ' A test that already exited the program skips the menu click. Otherwise the click runs on
        ' the program's thread.
        If Not _ended.WaitOne(0) Then _form.Invoke(New MethodInvoker(AddressOf _form.miExit.PerformClick))
        ' The runner must be free before the next test queues its start.
        Assert.True(_ended.WaitOne(5000))
    End Sub

    ''' <summary>
    ''' Up to 100 probes 100 ms apart, about 10 seconds. A timeout gives False instead of throwing.
    ''' </summary>
    Friend Shared Function WaitFor(ByVal probe As Func(Of Boolean)) As Boolean
        For attempt As Integer = 1 To 100
            If probe() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>
    ''' With no predicate, any open form of type T matches. If none appears in time, First throws
    ''' InvalidOperationException.
    ''' </summary>
    Private Shared Function OpenForm(Of T As Form)(Optional ByVal wanted As Func(Of T, Boolean) = Nothing) As T
        wanted = If(wanted, Function(form) True)
        WaitFor(Function() Application.OpenForms.OfType(Of T).Any(wanted))
        Return Application.OpenForms.OfType(Of T).First(wanted)
    End Function

    Private Function Member(ByVal name As String) As Object
        ' The field name must exist on Form1 exactly as given; otherwise GetField gives Nothing
        ' and GetValue throws.
        Return GetType(Form1).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(_form)
    End Function

    ' Plays the Skype client on the configured port and lets the 30-second timer attach to it now.
    Private Sub Attach()
        Dim client As New TcpListener(IPAddress.Loopback, SkypePort)
        client.Start()
        ' The next timer tick, 100 ms away, calls Connect. AcceptTcpClient below blocks until that
        ' connection arrives.
        _form.Timer1.Interval = 100
        _skype = New StreamWriter(client.AcceptTcpClient().GetStream())
        _skype.AutoFlush = True
        ' Only the listening stops. The accepted connection stays open for CallStatus.
        client.Stop()
        Dim access As SKYPEAPILib.Access = CType(Member("_objSkype"), SKYPEAPILib.Access)
        ' Handlers run in the order they were added. The form's handler was attached first, so
        ' this one signals only after the program has handled the status.
        AddHandler access.CallStatusChanged, Sub(changed, status) _handled.Set()
    End Sub

    ' Sends a call's status and waits until the program has handled it.
    Private Sub CallStatus(ByVal status As String)
        ' The stub turns "CALL 1 STATUS X" into clsX, ignoring case. An unknown X becomes
        ' clsUnknown.
        _skype.WriteLine("CALL 1 STATUS " & status)
        Assert.True(_handled.WaitOne(5000))
    End Sub

    Private Function Messages() As String()
        Return If(File.Exists(_log), File.ReadAllLines(_log), New String() {})
    End Function

    <Fact> Public Sub StartShowsTheEnabledTrayIconWithItsMenu()
        ' The Access exists even with no Skype peer listening, because creating it opens no
        ' connection.
        Assert.True(_form.NotifyIcon1.Visible)
        Assert.Equal("Mute for Skype", _form.NotifyIcon1.Text)
        Assert.Same(Member("EnabledIcon"), _form.NotifyIcon1.Icon)
        Assert.Equal(New String() {"&Enable", "-", "&About", "&Exit"}, _form.cntTrayMenu.MenuItems.Cast(Of MenuItem).Select(Function(item) item.Text))
        Assert.True(_form.miEnable.Checked)
        Assert.NotNull(Member("_objSkype"))
    End Sub

    <Fact> Public Sub TheTimerRetriesUntilSkypeIsThere()
        _form.Timer1.Interval = 100
        ' With no peer listening, Connect fails and the not-available balloon appears. The timer
        ' keeps retrying until Attach gives it a peer.
        Assert.True(WaitFor(Function() _form.NotifyIcon1.BalloonTipText = "Skype not located. Is Skype running?"))
        Attach()
        Assert.True(WaitFor(Function() _form.NotifyIcon1.BalloonTipText = "Connected to Skype"))
    End Sub

    <Fact> Public Sub ACallStopsThePlayerOnceAndItsEndPlaysItAgain()
        Attach()
        ' Trace: INPROGRESS while Unknown mutes and sets Muted. ONHOLD and the second INPROGRESS
        ' see Muted and do nothing. The first FINISHED starts the player and sets Playing. The
        ' second FINISHED sees Playing and does nothing. That gives exactly two messages.
        For Each status As String In New String() {"INPROGRESS", "ONHOLD", "INPROGRESS", "FINISHED", "FINISHED"}
            CallStatus(status)
        Next
        Assert.Equal(New String() {"SendMessage(1, 0x111, 40047, 0)", "SendMessage(1, 0x111, 40045, 0)"}, Messages())
    End Sub

    <Fact> Public Sub WhileDisabledACallDoesNotMuteButAMutedPlayerStillPlaysAgain()
        _form.Invoke(New MethodInvoker(AddressOf _form.miEnable.PerformClick))
        Assert.False(_form.miEnable.Checked)
        Assert.Same(Member("DisabledIcon"), _form.NotifyIcon1.Icon)
        Attach()
        ' While disabled, INPROGRESS leaves the status Unknown, so the later EARLYMEDIA can still
        ' mute.
        CallStatus("INPROGRESS")
        Assert.Empty(Messages())
        _form.Invoke(New MethodInvoker(AddressOf _form.miEnable.PerformClick))
        Assert.Same(Member("EnabledIcon"), _form.NotifyIcon1.Icon)
        CallStatus("EARLYMEDIA")
        _form.Invoke(New MethodInvoker(AddressOf _form.miEnable.PerformClick))
        ' The end of a call does not check the enabled flag, so a muted player starts again even
        ' though muting was switched off before.
        CallStatus("FINISHED")
        Assert.Equal(New String() {"SendMessage(1, 0x111, 40047, 0)", "SendMessage(1, 0x111, 40045, 0)"}, Messages())
    End Sub

    <Fact> Public Sub AboutListsThePluginWhoseInfoOpensOnADoubleClick()
        ' BeginInvoke keeps the test thread free while the modal About dialog runs on the
        ' program's thread.
        Dim showing As IAsyncResult = _form.BeginInvoke(New MethodInvoker(AddressOf _form.miAbout.PerformClick))
        Dim about As About = OpenForm(Of About)()
        Assert.Equal(GetType(Form1).Assembly.GetName().Version.ToString(), about.lbVersion.Text)
        Assert.Equal("Mute for Winamp & Sonique", about.listbPlugins.Items.Cast(Of Object).Single().ToString())
        about.Invoke(Sub() about.listbPlugins.SelectedIndex = 0)
        ' OnDoubleClick is protected, so it is reached through reflection. It runs on the About
        ' dialog's thread through BeginInvoke, because it opens another modal dialog.
        Dim opening As IAsyncResult = about.BeginInvoke(Sub() GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(about.listbPlugins, New Object() {EventArgs.Empty}))
        Dim info As PluginInfo = OpenForm(Of PluginInfo)()
        Assert.Equal("Mute for Winamp & Sonique", info.lbName.Text)
        Assert.Equal("(c) 2005 Mirinex. John Doe.", info.lbCopyright.Text)
        Assert.Equal("http://blog.author.example/", info.lbURL.Links(0).LinkData)
        Assert.Equal(info.lbURL.Text.Length, info.lbURL.LinkArea.Length)
        ' Each dialog's ShowDialog returns before the next closes: Mono loses an Exit made while one runs.
        info.Invoke(New MethodInvoker(AddressOf info.Close))
        ' The inner dialog is closed and its call ended before the outer dialog closes, so each
        ' ShowDialog returns in order.
        about.EndInvoke(opening)
        about.Invoke(New MethodInvoker(AddressOf about.Close))
        _form.EndInvoke(showing)
    End Sub

    <Fact> Public Sub ExitRemovesTheIconAndEndsTheProgram()
        _form.Invoke(New MethodInvoker(AddressOf _form.miExit.PerformClick))
        Assert.True(_ended.WaitOne(5000))
        ' The icon is hidden before the program exits, so it stays hidden afterwards.
        Assert.False(_form.NotifyIcon1.Visible)
    End Sub

    <Fact> Public Sub ThePluginsFolderGivesOneWinAmpAndAMissingFolderIsAnError()
        Assert.Equal("Mirinex.Util.Skype.Plugin.WinAmp_RemoteControl.WinAmp", PluginManager.GetPlugins().Cast(Of Object).Single().GetType().FullName)
        Directory.Move(_plugins, _plugins & "-moved")
        Try
            ' The shared constructor once more, as at the first use in a run without the folder.
            Dim reading As IAsyncResult = _form.BeginInvoke(Sub() GetType(PluginManager).TypeInitializer.Invoke(Nothing, Nothing))
            Dim message As Form = OpenForm(Of Form)(Function(form) Not TypeOf form Is Form1)
            message.Invoke(New MethodInvoker(AddressOf message.Close))
            Dim dialog As ErrorReportForm = OpenForm(Of ErrorReportForm)()
            Assert.Contains("Plugin directory doesn't exist", dialog.txtError.Text)
            dialog.Invoke(New MethodInvoker(AddressOf dialog.btnClose.PerformClick))
            _form.EndInvoke(reading)
            ' After the failed read, no plug-ins are listed.
            Assert.Empty(PluginManager.GetPlugins())
        Finally
            Directory.Move(_plugins & "-moved", _plugins)
            ' Reloads the plug-ins from the restored folder, so later tests find WinAmp again.
            PluginManager.ReadPlugins(_plugins)
        End Try
    End Sub

    <Fact> Public Sub WinAmpSendsKeysToStudioAndNothingWithoutAPlayer()
        ' Called late-bound through Object, so the plug-in type is never named at compile time.
        Dim winAmp As Object = PluginManager.GetPlugins()(0)
        Environment.SetEnvironmentVariable("USER32_WINDOW_CLASS", "Studio")
        ' With the "Studio" window class, muting and starting each log three messages for a key.
        ' With no window class, MutePlayer logs nothing.
        winAmp.MutePlayer()
        winAmp.StartPlayer()
        Environment.SetEnvironmentVariable("USER32_WINDOW_CLASS", Nothing)
        winAmp.MutePlayer()
        Assert.False(winAmp.IsPlayerConnected)
        Assert.Equal(New String() {"SendMessage(1, 0x100, 86, 47)", "SendMessage(1, 0x102, 86, 47)", "SendMessage(1, 0x101, 86, 47)",
                                   "SendMessage(1, 0x100, 88, 45)", "SendMessage(1, 0x102, 88, 45)", "SendMessage(1, 0x101, 88, 45)"}, Messages())
    End Sub

    <Fact> Public Sub AnErrorShowsTheMessageThenTheReportDialogThatSendsIt()
        Using server As New ReportServer
            ' OnThreadException reaches the program's ThreadException handler on its own thread.
            ' That handler shows a modal message first and the report dialog after the message is
            ' closed.
            Dim reporting As IAsyncResult = _form.BeginInvoke(Sub() Application.OnThreadException(CrashReportTests.Thrown()))
            Dim message As Form = OpenForm(Of Form)(Function(form) Not TypeOf form Is Form1)
            Assert.True(message.Modal)
            message.Invoke(New MethodInvoker(AddressOf message.Close))
            Dim dialog As ErrorReportForm = OpenForm(Of ErrorReportForm)()
            Assert.Contains("outer failure", dialog.txtError.Text)
            ' Invoke waits until sending has finished, so the label and the progress bar already
            ' show the final state.
            dialog.Invoke(New MethodInvoker(AddressOf dialog.btnSend.PerformClick))
            Assert.Equal("Done.", dialog.lbAction.Text)
            Assert.Equal(100, dialog.pbProgress.Value)
            Assert.Contains("ExceptionMessage: inner cause", server.Read())
            dialog.Invoke(New MethodInvoker(AddressOf dialog.btnClose.PerformClick))
            _form.EndInvoke(reporting)
        End Using
    End Sub

End Class
