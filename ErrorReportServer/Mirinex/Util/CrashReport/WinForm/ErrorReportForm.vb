Imports Mirinex.Util.CrashReport.Library

Namespace Mirinex.Util.CrashReport.WinForm

''' <summary>
''' Shows an error report and sends it to the error report server on request.
''' </summary>
Public Class ErrorReportForm

  Private WithEvents _report As DataErrorReport

  Public Sub New(ByVal applicationName As String, ByVal exception As Exception)
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    _report = New DataErrorReport(exception, applicationName)
    txtError.Text = _report.ToString
  End Sub

  Private Sub btnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSend.Click
    _report.ReportToServer()
  End Sub

  Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
    Me.Close()
  End Sub

  Private Sub _report_ProgressChanged(ByVal sender As Object, ByVal Progress As Integer) Handles _report.ProgressChanged
    pbProgress.Value = Progress
    pbProgress.Refresh()
  End Sub

  Private Sub _report_CurrentActionChanged(ByVal sender As Object, ByVal Description As String) Handles _report.CurrentActionChanged
    lbAction.Text = Description
    lbAction.Refresh()
  End Sub

End Class

End Namespace
