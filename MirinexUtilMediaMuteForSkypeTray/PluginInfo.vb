Public Class PluginInfo

    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Sub New(ByVal plugin As Mirinex.Util.Media.MuteForSkype.Extension.PluginInfo)

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        lbName.Text = plugin.FriendlyName
        lbDescription.Text = plugin.MoreInfoText
        lbVersion.Text = plugin.Version.ToString
        lbURL.Text = plugin.URL
        ' Setting LinkArea creates the single link that Links(0) reads next.
        lbURL.LinkArea = New LinkArea(0, lbURL.Text.Length)
        ' The click handler reads the URL back from LinkData.
        lbURL.Links(0).LinkData = lbURL.Text ' put url in linkdata

        lbCopyright.Text = plugin.Copyright

    End Sub

    Private Sub lbURL_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lbURL.LinkClicked
        'Start a browser when user clicks on the link
        Try
            ' Text that is not an absolute URI throws here, so nothing is started.
            Dim rUrl As New Uri(Convert.ToString(e.Link.LinkData))
            System.Diagnostics.Process.Start(rUrl.ToString)
        Catch ex As Exception

        End Try
    End Sub


End Class
