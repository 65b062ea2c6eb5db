Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents miEnable As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents miAbout As System.Windows.Forms.MenuItem
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents cntTrayMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents miExit As System.Windows.Forms.MenuItem
    Friend WithEvents Timer1 As System.Timers.Timer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.cntTrayMenu = New System.Windows.Forms.ContextMenu
        Me.miEnable = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.miAbout = New System.Windows.Forms.MenuItem
        Me.miExit = New System.Windows.Forms.MenuItem
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Timer1 = New System.Timers.Timer
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'cntTrayMenu
        '
        Me.cntTrayMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.miEnable, Me.MenuItem2, Me.miAbout, Me.miExit})
        '
        'miEnable
        '
        Me.miEnable.Index = 0
        Me.miEnable.Text = "&Enable"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.Text = "-"
        '
        'miAbout
        '
        Me.miAbout.Index = 2
        Me.miAbout.Text = "&About"
        '
        'miExit
        '
        Me.miExit.Index = 3
        Me.miExit.Text = "&Exit"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenu = Me.cntTrayMenu
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "Mute for Skype"
        Me.NotifyIcon1.Visible = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 30000
        Me.Timer1.SynchronizingObject = Me
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(8, 148)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.Text = "MuteForSkype"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

End Class
