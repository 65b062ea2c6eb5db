Namespace Mirinex.Util.CrashReport.WinForm

Partial Class ErrorReportForm
  Inherits System.Windows.Forms.Form

  Friend WithEvents txtError As System.Windows.Forms.TextBox
  Friend WithEvents lbAction As System.Windows.Forms.Label
  Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
  Friend WithEvents btnSend As System.Windows.Forms.Button
  Friend WithEvents btnClose As System.Windows.Forms.Button

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'Form overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.txtError = New System.Windows.Forms.TextBox
    Me.lbAction = New System.Windows.Forms.Label
    Me.pbProgress = New System.Windows.Forms.ProgressBar
    Me.btnSend = New System.Windows.Forms.Button
    Me.btnClose = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'txtError
    '
    Me.txtError.Location = New System.Drawing.Point(8, 8)
    Me.txtError.Multiline = True
    Me.txtError.Name = "txtError"
    Me.txtError.ReadOnly = True
    Me.txtError.ScrollBars = System.Windows.Forms.ScrollBars.Both
    Me.txtError.Size = New System.Drawing.Size(376, 200)
    Me.txtError.TabIndex = 0
    '
    'lbAction
    '
    Me.lbAction.Location = New System.Drawing.Point(8, 216)
    Me.lbAction.Name = "lbAction"
    Me.lbAction.Size = New System.Drawing.Size(376, 16)
    Me.lbAction.TabIndex = 1
    '
    'pbProgress
    '
    Me.pbProgress.Location = New System.Drawing.Point(8, 236)
    Me.pbProgress.Name = "pbProgress"
    Me.pbProgress.Size = New System.Drawing.Size(376, 16)
    Me.pbProgress.TabIndex = 2
    '
    'btnSend
    '
    Me.btnSend.Location = New System.Drawing.Point(224, 264)
    Me.btnSend.Name = "btnSend"
    Me.btnSend.Size = New System.Drawing.Size(75, 23)
    Me.btnSend.TabIndex = 3
    Me.btnSend.Text = "&Send"
    '
    'btnClose
    '
    Me.btnClose.Location = New System.Drawing.Point(309, 264)
    Me.btnClose.Name = "btnClose"
    Me.btnClose.Size = New System.Drawing.Size(75, 23)
    Me.btnClose.TabIndex = 4
    Me.btnClose.Text = "&Close"
    '
    'ErrorReportForm
    '
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.ClientSize = New System.Drawing.Size(392, 296)
    Me.Controls.Add(Me.btnClose)
    Me.Controls.Add(Me.btnSend)
    Me.Controls.Add(Me.pbProgress)
    Me.Controls.Add(Me.lbAction)
    Me.Controls.Add(Me.txtError)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "ErrorReportForm"
    Me.Text = "Error Report"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

End Class

End Namespace
