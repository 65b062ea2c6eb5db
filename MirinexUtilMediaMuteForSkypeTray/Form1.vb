' Runs a tray application that mutes media players while a Skype call is active and restarts them
' when it ends. Loading the form creates the Skype API access object. A timer then keeps
' connecting while the connection status is unknown, and attachment changes show balloon tips.
' Call status events drive every plugin from PluginManager: pStatus records whether this code
' muted them, and bEnabled, toggled from the tray menu, decides whether muting may start.
' Exceptions on the UI thread or elsewhere are shown in a message box, then in a crash report
' dialog.
Imports System.Reflection
Imports System.Threading
Imports Mirinex.Util.Media.MuteForSkype.Extension


Public Class Form1

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.NotifyIcon1.ContextMenu = Me.cntTrayMenu

        ' Both hooks are needed: Application.ThreadException covers exceptions on the Windows
        ' Forms thread, and UnhandledException covers those raised anywhere else.
        AddHandler Application.ThreadException, AddressOf MyThreadExceptionEventHandler
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyUnhandledExceptionEventHandler
    End Sub

#Region " Declarations "

    ''' <summary>
    ''' Stays Nothing if creating the COM object fails in Form1_Load, so later uses must expect
    ''' that.
    ''' </summary>
    Private WithEvents objSkype As SKYPEAPILib.Access
    Private objConversion As New SKYPEAPILib.Conversion
    ''' <summary>
    ''' Starts as Unknown, which the muting branch treats like Playing, so the first active call
    ''' mutes even before any player state is known.
    ''' </summary>
    Private pStatus As IMuter.PlayerStatusEnum = IMuter.PlayerStatusEnum.Unknown
    Private bConnected As Boolean = False
    Private bEnabled As Boolean = True
    Dim res As New System.Resources.ResourceManager(GetType(Form1))

    ''' <summary>
    ''' Loaded once per form from embedded manifest resources matched by exact name; Enable and
    ''' Disable only swap these references.
    ''' </summary>
    Dim EnabledIcon As New Icon(GetResource("logo32.ico"))
    Dim DisabledIcon As New Icon(GetResource("logo32bw.ico"))

#End Region

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Only the tray icon is meant to be visible; the form itself stays hidden.
        Me.Hide()
        Me.Refresh()

        Me.NotifyIcon1.Visible = True
        ' Enabled first, so the tray icon is set before a failure below can switch it to the
        ' disabled icon.
        Me.EnableMuteForSkype()

        Try
            Me.objSkype = New SKYPEAPILib.Access
        Catch ex As System.Exception
            Me.DisableMuteForSkype()
        End Try

        ' Guards the failed-creation case above, where objSkype is still Nothing.
        If Not Me.objSkype Is Nothing Then
            debug(Me.objConversion.SkypeConnectionStatusAsText(Me.objSkype.ConnectionStatus))
        End If

    End Sub

    Private Sub ConnectToSkype()
        Me.objSkype.Connect()
    End Sub

    Private Sub DisConnectFromSkype()

    End Sub

#Region " Soap stuff "

    Private Sub objSkype_Command(ByVal Command As String) Handles objSkype.Command

        Me.debug(">> " + Command)

    End Sub

    Private Sub objSkype_Result(ByVal Description As String) Handles objSkype.Result

        Me.debug("<< " + Description)

    End Sub

    Private Sub objSkype_CallStatusChanged(ByVal ChangedCall As SKYPEAPILib.Call, ByVal Status As SKYPEAPILib.SkypeCallProgress) Handles objSkype.CallStatusChanged

        Select Case Status
            Case SKYPEAPILib.SkypeCallProgress.clsUnknown, SKYPEAPILib.SkypeCallProgress.clsUnplaced, _
                 SKYPEAPILib.SkypeCallProgress.clsRouting, SKYPEAPILib.SkypeCallProgress.clsFailed, _
                 SKYPEAPILib.SkypeCallProgress.clsFinished, SKYPEAPILib.SkypeCallProgress.clsMissed, _
                 SKYPEAPILib.SkypeCallProgress.clsRefused, SKYPEAPILib.SkypeCallProgress.clsBusy
                ' Players are restarted only if this code muted them. Example: clsInProgress mutes
                ' every plugin and sets Muted; clsFinished then starts every plugin and sets
                ' Playing; a second clsFinished does nothing, because the status is no longer
                ' Muted.
                If Me.pStatus = IMuter.PlayerStatusEnum.Muted Then
                    Dim i As IMuter
                    For Each i In PluginManager.GetPlugins
                        i.StartPlayer()
                    Next
                    Me.pStatus = IMuter.PlayerStatusEnum.Playing
                End If

            Case SKYPEAPILib.SkypeCallProgress.clsEarlyMedia, _
                 SKYPEAPILib.SkypeCallProgress.clsInProgress, _
                 SKYPEAPILib.SkypeCallProgress.clsOnHold
                ' Unknown is accepted besides Playing, so a call still mutes while the player state
                ' is not yet known. Nothing is muted while disabled.
                If Me.bEnabled And (Me.pStatus = IMuter.PlayerStatusEnum.Playing Or Me.pStatus = IMuter.PlayerStatusEnum.Unknown) Then
                    Dim i As IMuter
                    For Each i In PluginManager.GetPlugins
                        i.MutePlayer()
                    Next
                    Me.pStatus = IMuter.PlayerStatusEnum.Muted
                End If
        End Select

    End Sub

#End Region

    Sub debug(ByVal s As String)

    End Sub

    Private Sub miEnable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miEnable.Click
        ' Acts as a toggle; both methods keep the menu check mark, bEnabled and the tray icon in
        ' step.
        If bEnabled Then
            Me.DisableMuteForSkype()
        Else
            Me.EnableMuteForSkype()
        End If
    End Sub

    Public Sub EnableMuteForSkype()
        Me.miEnable.Checked = True
        Me.bEnabled = True
        Me.NotifyIcon1.Icon = EnabledIcon
    End Sub

    Public Sub DisableMuteForSkype()
        Me.miEnable.Checked = False
        Me.bEnabled = False
        Me.NotifyIcon1.Icon = DisabledIcon
    End Sub

    Private Shared m_Assembly As Assembly = Assembly.GetExecutingAssembly()
    Private Shared m_AssemblyPath As String = m_Assembly.GetName().Name.Replace(" ", "_")

    ''' <summary>
    ''' Returns the embedded stream whose name exactly matches FileName, read from the shared
    ''' executing assembly.
    ''' </summary>
    Private Shared Function GetResource(ByVal FileName As String) As System.IO.Stream
        Return m_Assembly.GetManifestResourceStream(FileName)
    End Function

    Private Sub miExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miExit.Click
        Me.NotifyIcon1.Visible = False
        Application.Exit()
    End Sub

    Private Sub miAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miAbout.Click
        Dim dlgAbout As New About
        dlgAbout.ShowDialog(Me)
        dlgAbout.Dispose()
    End Sub


    ''' <summary>
    ''' Available and PendingAuthorization are ignored on purpose; only success, not-found and
    ''' refusal are shown to the user.
    ''' </summary>
    Private Sub objSkype_APIStatusChanged(ByVal Status As SKYPEAPILib.SkypeAPIAttachmentStatus) Handles objSkype.AttachmentStatus
        Select Case Status
            Case SKYPEAPILib.SkypeAPIAttachmentStatus.apiAttachAvailable

            Case SKYPEAPILib.SkypeAPIAttachmentStatus.apiAttachPendingAuthorization

            Case SKYPEAPILib.SkypeAPIAttachmentStatus.apiAttachSuccess
                ToolTip.NotifyBalloon(Me.NotifyIcon1, "Success", "Connected to Skype", ToolTip.BalloonMessageType.Info, 1000)

            Case SKYPEAPILib.SkypeAPIAttachmentStatus.apiAttachNotAvailable, _
                    SKYPEAPILib.SkypeAPIAttachmentStatus.apiAttachUnknown
                ToolTip.NotifyBalloon(Me.NotifyIcon1, "Problem", "Skype not located. Is Skype running?", ToolTip.BalloonMessageType.Error, 1000)
            Case SKYPEAPILib.SkypeAPIAttachmentStatus.apiAttachRefused
                ToolTip.NotifyBalloon(Me.NotifyIcon1, "Refused", "Connection to SKYPE refused.", ToolTip.BalloonMessageType.Error, 1000)

        End Select

    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        Try
            ' An existing connection status other than conUnknown needs no action, so a connect
            ' attempt is made only while the status is unknown.
            If Me.objSkype.ConnectionStatus <> SKYPEAPILib.SkypeConnectionStatus.conUnknown Then
            Else
                Me.ConnectToSkype()
            End If
        Catch ex As System.Exception
            ' This path is reached when reading the status throws, for example while objSkype is
            ' Nothing. If the retry fails too, the user is asked whether Skype is running.
            Try
                Me.ConnectToSkype()
            Catch ex2 As System.Exception

                ToolTip.NotifyBalloon(Me.NotifyIcon1, "Title", "Skype not located. Is Skype running?", ToolTip.BalloonMessageType.Info, 1000)
            End Try
        End Try
    End Sub

#Region " Exceptions "

    Sub MyUnhandledExceptionEventHandler(ByVal sender As Object, _
                                         ByVal args As System.UnhandledExceptionEventArgs)
        ' ExceptionObject is typed Object, so this cast assumes the thrown object is a .NET
        ' Exception.
        Dim e As Exception = CType(args.ExceptionObject, Exception)
        MsgBox("MyUnhandledExceptionEventHandler caught : " + e.Message, MsgBoxStyle.Critical)
        Dim error_dlg As New Mirinex.Util.CrashReport.WinForm.ErrorReportForm("MuteForSkype", e)
        error_dlg.ShowDialog(Me)
        error_dlg.Dispose()
    End Sub

    Sub MyThreadExceptionEventHandler(ByVal sender As Object, _
                                      ByVal args As Threading.ThreadExceptionEventArgs)
        ' Same reporting path as the handler above, but ThreadExceptionEventArgs already gives a
        ' typed Exception.
        Dim e As Exception = args.Exception
        MsgBox("MyThreadExceptionEventHandler caught : " + e.Message, MsgBoxStyle.Critical)
        Dim error_dlg As New Mirinex.Util.CrashReport.WinForm.ErrorReportForm("MuteForSkype", e)
        error_dlg.ShowDialog(Me)
        error_dlg.Dispose()
    End Sub

#End Region

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim myException As System.Exception

        Try
            Throw New Exception("My best exception" & Now.ToLongTimeString)
        Catch myException
            Throw New System.Exception("after Try ex", myException)
        End Try

    End Sub


End Class
