''' <summary>
''' Shows a balloon tip over a tray icon.
''' </summary>
Public Class ToolTip

    Public Enum BalloonMessageType
        Info
        [Error]
    End Enum

    Public Shared Sub NotifyBalloon(ByVal icon As NotifyIcon, ByVal title As String, ByVal text As String, ByVal type As BalloonMessageType, ByVal timeout As Integer)
        icon.BalloonTipTitle = title
        icon.BalloonTipText = text
        ' Any type other than Info, which here can only be Error, shows the error icon.
        icon.BalloonTipIcon = If(type = BalloonMessageType.Info, ToolTipIcon.Info, ToolTipIcon.Error)
        ' The timeout is given in milliseconds.
        icon.ShowBalloonTip(timeout)
    End Sub

End Class
