<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PluginInfo
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lbURL As System.Windows.Forms.LinkLabel
    Friend WithEvents lbName As System.Windows.Forms.Label
    Friend WithEvents lbVersion As System.Windows.Forms.Label
    Friend WithEvents lbDescription As System.Windows.Forms.Label
    Friend WithEvents lbCopyright As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(PluginInfo))
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.lbURL = New System.Windows.Forms.LinkLabel
        Me.lbName = New System.Windows.Forms.Label
        Me.lbVersion = New System.Windows.Forms.Label
        Me.lbDescription = New System.Windows.Forms.Label
        Me.lbCopyright = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Name:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(72, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Version:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 80)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(72, 16)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Description:"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 112)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 16)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Copyright:"
        '
        'lbURL
        '
        Me.lbURL.Location = New System.Drawing.Point(96, 144)
        Me.lbURL.Name = "lbURL"
        Me.lbURL.Size = New System.Drawing.Size(168, 16)
        Me.lbURL.TabIndex = 4
        '
        'lbName
        '
        Me.lbName.Location = New System.Drawing.Point(96, 16)
        Me.lbName.Name = "lbName"
        Me.lbName.Size = New System.Drawing.Size(168, 24)
        Me.lbName.TabIndex = 5
        '
        'lbVersion
        '
        Me.lbVersion.Location = New System.Drawing.Point(96, 48)
        Me.lbVersion.Name = "lbVersion"
        Me.lbVersion.Size = New System.Drawing.Size(168, 24)
        Me.lbVersion.TabIndex = 6
        '
        'lbDescription
        '
        Me.lbDescription.Location = New System.Drawing.Point(96, 80)
        Me.lbDescription.Name = "lbDescription"
        Me.lbDescription.Size = New System.Drawing.Size(168, 24)
        Me.lbDescription.TabIndex = 7
        '
        'lbCopyright
        '
        Me.lbCopyright.Location = New System.Drawing.Point(96, 112)
        Me.lbCopyright.Name = "lbCopyright"
        Me.lbCopyright.Size = New System.Drawing.Size(168, 24)
        Me.lbCopyright.TabIndex = 8
        '
        'PluginInfo
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(274, 168)
        Me.Controls.Add(Me.lbCopyright)
        Me.Controls.Add(Me.lbDescription)
        Me.Controls.Add(Me.lbVersion)
        Me.Controls.Add(Me.lbName)
        Me.Controls.Add(Me.lbURL)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "PluginInfo"
        Me.Text = "MuteForSkype Plugin Info"
        Me.ResumeLayout(False)

    End Sub

End Class
