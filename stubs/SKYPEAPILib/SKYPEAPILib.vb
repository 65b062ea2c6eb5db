' Stand-in for the Skype client's COM API, SKYPEAPILib, with only the members that the tray program
' calls. The Skype client is a peer on loopback at the port that the setting SKYPEAPILib.Port
' names: Connect attaches to it, each line that the peer sends raises Result, and a line
' "CALL <id> STATUS <status>" also raises CallStatusChanged. Events from the peer are raised on
' the thread that made the Access.

Public Enum SkypeConnectionStatus
    conUnknown
    conOnline
End Enum

Public Enum SkypeAPIAttachmentStatus
    apiAttachUnknown
    apiAttachSuccess
    apiAttachPendingAuthorization
    apiAttachRefused
    apiAttachNotAvailable
    apiAttachAvailable
End Enum

Public Enum SkypeCallProgress
    clsUnknown
    clsUnplaced
    clsRouting
    clsEarlyMedia
    clsFailed
    clsInProgress
    clsOnHold
    clsFinished
    clsMissed
    clsRefused
    clsBusy
End Enum

Public Class [Call]
End Class

Public Class Conversion
    Public Function SkypeConnectionStatusAsText(ByVal Status As SkypeConnectionStatus) As String
        Return Status.ToString().Substring(3)
    End Function
End Class

Public Class Access
    Public Event Command(ByVal Command As String)
    Public Event Result(ByVal Description As String)
    Public Event CallStatusChanged(ByVal ChangedCall As [Call], ByVal Status As SkypeCallProgress)
    Public Event AttachmentStatus(ByVal Status As SkypeAPIAttachmentStatus)

    Private ReadOnly _context As Threading.SynchronizationContext = If(Threading.SynchronizationContext.Current, New Threading.SynchronizationContext)
    Private _status As SkypeConnectionStatus = SkypeConnectionStatus.conUnknown
    ' Read once: under Mono, System.Web replaces the program's settings once a report is sent.
    Private Shared ReadOnly Port As Integer = CInt(ConfigurationManager.AppSettings("SKYPEAPILib.Port"))

    Public ReadOnly Property ConnectionStatus() As SkypeConnectionStatus
        Get
            Return _status
        End Get
    End Property

    Public Sub Connect()
        Dim client As New TcpClient
        Try
            client.Connect(IPAddress.Loopback, Port)
        Catch ex As SocketException
            RaiseEvent AttachmentStatus(SkypeAPIAttachmentStatus.apiAttachNotAvailable)
            Return
        End Try
        _status = SkypeConnectionStatus.conOnline
        RaiseEvent AttachmentStatus(SkypeAPIAttachmentStatus.apiAttachSuccess)
        Dim reader As New Threading.Thread(Sub() Listen(client))
        reader.IsBackground = True
        reader.Start()
    End Sub

    ' Reads the peer's lines until it hangs up; then the status is unknown again.
    Private Sub Listen(ByVal client As TcpClient)
        Try
            Using lines As New StreamReader(client.GetStream())
                Dim line As String = lines.ReadLine()
                While line IsNot Nothing
                    Dim received As String = line
                    _context.Post(Sub(state) Raise(received), Nothing)
                    line = lines.ReadLine()
                End While
            End Using
        Catch ex As IOException
        End Try
        _context.Post(Sub(state) _status = SkypeConnectionStatus.conUnknown, Nothing)
    End Sub

    Private Sub Raise(ByVal line As String)
        RaiseEvent Result(line)
        Dim words As String() = line.Split(" "c)
        Dim status As SkypeCallProgress
        If words.Length = 4 AndAlso words(0) = "CALL" AndAlso words(2) = "STATUS" Then
            If Not [Enum].TryParse("cls" & words(3), True, status) Then status = SkypeCallProgress.clsUnknown
            RaiseEvent CallStatusChanged(New [Call], status)
        End If
    End Sub
End Class
