Imports Mirinex.Util.CrashReport.Library

''' <summary>
''' The error report server stand-in at the configured address, storing into a new file.
''' </summary>
Friend Class ReportServer
    Implements IDisposable

    ''' <summary>
    ''' This is read once, when the type is first used, before a report in this domain can replace
    ''' the settings. HttpListener only accepts a prefix that ends with "/", so the configured URL
    ''' must end with one.
    ''' </summary>
    Private Shared ReadOnly Address As String = ConfigurationManager.AppSettings("ErrorReport.ErrorReportServer.URL")
    ''' <summary>
    ''' Each server gets its own file, so the server's running error IDs start again at 1 for every
    ''' test that makes one.
    ''' </summary>
    Public ReadOnly Reports As String = Path.GetTempFileName()
    Private ReadOnly _listener As New HttpListener

    Public Sub New()
        ' GetTempFileName creates the file empty. Deleting it lets Read give "" until the first
        ' report is stored.
        File.Delete(Reports)
        _listener.Prefixes.Add(Address)
        _listener.Start()
        ' Requests are answered one at a time on this thread. The loop only ends when Dispose
        ' closes the listener, which makes the waiting GetContext throw HttpListenerException.
        Dim answering As New Threading.Thread(Sub()
                                                  Try
                                                      Do
                                                          ErrorReportServer.Program.Answer(_listener.GetContext(), Reports)
                                                      Loop
                                                  Catch ex As HttpListenerException
                                                  End Try
                                              End Sub)
        ' As a background thread, it does not keep the test process alive if a server is never
        ' disposed.
        answering.IsBackground = True
        answering.Start()
    End Sub

    ''' <summary>
    ''' Gives "" when no report reached the server.
    ''' </summary>
    Public Function Read() As String
        Return If(File.Exists(Reports), File.ReadAllText(Reports), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener stops the answering thread.
        _listener.Close()
    End Sub
End Class

''' <summary>
''' Under Mono, System.Web replaces a domain's settings once it is used, so each report that uses
''' it is made in a new domain with the program's settings and the given ones, and hands back the
''' text it stores as "result".
''' </summary>
Public Class CrashReportTests

    ''' <summary>
    ''' The settings come as key and value pairs in order. The new domain gets a copy of this
    ''' domain's configuration with the pairs added, so the base configuration file is never
    ''' changed. The callback must put its answer under "result" through SetData.
    ''' </summary>
    Private Shared Function InNewDomain(ByVal report As CrossAppDomainDelegate, ByVal ParamArray settings As String()) As String
        Dim setup As AppDomainSetup = AppDomain.CurrentDomain.SetupInformation
        Dim config As XDocument = XDocument.Load(setup.ConfigurationFile)
        ' Each step takes one pair. For example, {"A", "1", "B", "2"} adds A=1 when i is 0 and B=2
        ' when i is 2. The configuration must already have an appSettings element.
        For i As Integer = 0 To settings.Length - 1 Step 2
            config.Root.Element("appSettings").Add(<add key=<%= settings(i) %> value=<%= settings(i + 1) %>/>)
        Next
        ' A fresh temporary file per domain, so settings from one call never leak into the next.
        setup.ConfigurationFile = Path.GetTempFileName()
        config.Save(setup.ConfigurationFile)
        Dim domain As AppDomain = AppDomain.CreateDomain("report", Nothing, setup)
        ' The callback runs inside the new domain. It is a Shared method, so no test instance has
        ' to cross domains.
        domain.DoCallBack(report)
        Dim result As String = CStr(domain.GetData("result"))
        ' Unloading throws away the domain whose settings System.Web may have replaced.
        AppDomain.Unload(domain)
        Return result
    End Function

    ''' <summary>
    ''' Both exceptions are really thrown, so each carries a stack trace. The result is "outer
    ''' failure" with "inner cause" as its InnerException. The tray tests use it too.
    ''' </summary>
    Friend Shared Function Thrown() As Exception
        Try
            Try
                Throw New InvalidOperationException("inner cause")
            Catch inner As Exception
                Throw New ApplicationException("outer failure", inner)
            End Try
        Catch outer As Exception
            Return outer
        End Try
    End Function

    ' Returns what an SMTP client sends to 127.0.0.1:25 while send runs, or nothing.
    Private Shared Function ReceiveMail(ByVal send As Action) As String
        ' Plays an SMTP server on the standard port. Binding port 25 may need rights that the test
        ' run does not have.
        Dim smtp As New TcpListener(IPAddress.Loopback, 25)
        smtp.Start()
        ' Only one client is accepted. Every line it sends, except QUIT, is recorded.
        Dim received As Task(Of String) = Task.Run(Function()
                                                       Dim text As New Text.StringBuilder
                                                       Using client As TcpClient = smtp.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream())
                                                           writer.AutoFlush = True
                                                           ' The client waits for this greeting before its
                                                           ' first command.
                                                           writer.Write("220 localhost" & vbCrLf)
                                                           Dim data As Boolean = False
                                                           Dim line As String = reader.ReadLine()
                                                           While line IsNot Nothing AndAlso line <> "QUIT"
                                                               text.AppendLine(line)
                                                               ' Outside the message body, each command gets 250
                                                               ' and DATA gets 354. Lines inside the body get no
                                                               ' reply until "." ends the message with 250. For
                                                               ' example: MAIL FROM → 250, DATA → 354, body lines →
                                                               ' silence, "." → 250.
                                                               If Not data Then
                                                                   data = line = "DATA"
                                                                   writer.Write(If(data, "354 Go on", "250 OK") & vbCrLf)
                                                               ElseIf line = "." Then
                                                                   data = False
                                                                   writer.Write("250 OK" & vbCrLf)
                                                               End If
                                                               line = reader.ReadLine()
                                                           End While
                                                           writer.Write("221 Bye" & vbCrLf)
                                                       End Using
                                                       Return text.ToString()
                                                   End Function)
        ' send runs on this thread, and the mail exchange runs on the task at the same time.
        send()
        ' If nothing connected, stopping the listener makes AcceptTcpClient throw inside the task.
        ' Result then throws AggregateException, which becomes "".
        smtp.Stop()
        Try
            Return received.Result
        Catch nothingSent As AggregateException
            Return ""
        End Try
    End Function

    Private Shared Sub ReportChainToServer()
        Dim report As New DataErrorReport(Thrown(), "Example")
        Dim progress As New List(Of String)
        ' Progress numbers and action texts go into a single list, so the result shows how they
        ' interleave in the order they were raised.
        AddHandler report.ProgressChanged, Sub(sender, value) progress.Add(value.ToString())
        AddHandler report.CurrentActionChanged, Sub(sender, action) progress.Add(action)
        report.ReportToServer()
        AppDomain.CurrentDomain.SetData("result", String.Join(",", progress))
    End Sub

    ''' <summary>
    ''' The outer exception is stored first and gets ID 1. The inner one is stored second and gets
    ''' ID 2, and its ParentErrorID is the 1 that the server answered for the outer report. The
    ''' expected records use LF line ends, which is what Environment.NewLine gives on Unix.
    ''' </summary>
    <Fact> Public Sub ReportToServerSendsEachExceptionWithTheAnswerBeforeAsParent()
        Using server As New ReportServer
            Assert.Equal("0,Preparing data,Sending data,20,40,100,Done.", InNewDomain(AddressOf ReportChainToServer))
            Dim reports As String = server.Read()
            Assert.Contains("ErrorID: 1" & vbLf & "Method: DetailedReportWithNotice" & vbLf & "ExceptionMessage: outer failure", reports)
            Assert.Contains("ErrorID: 2" & vbLf & "Method: DetailedReportWithNotice" & vbLf & "ExceptionMessage: inner cause", reports)
            ' The stub writes the fields in element order, so an empty AddDescription comes right
            ' before ParentErrorID.
            Assert.Contains("AddDescription: " & vbLf & "ParentErrorID: 1", reports)
        End Using
    End Sub

    Private Shared Sub ReportToEmail()
        Dim report As New DataErrorReport(Thrown(), "Example")
        ' With an empty third argument, the mail goes through the server named in the SMTPServer
        ' setting that the test adds.
        report.ReportToEmail("", "", "")
    End Sub

    <Fact> Public Sub ReportToEmailSendsOneHtmlMailThroughTheConfiguredServer()
        ' The setting points the mail at the loopback listener of ReceiveMail.
        Dim mail As String = ReceiveMail(Sub() InNewDomain(AddressOf ReportToEmail, "ErrorReport.ErrorReportServer.SMTPServer", "127.0.0.1"))
        Assert.Contains("MAIL FROM: <error@errors.example>", mail)
        Assert.Contains("Subject: Error in Example", mail)
        Assert.Contains("Content-Type: text/html", mail)
        Assert.Contains("<b>Exception msg:</b> outer failure", mail)
        Assert.Contains("<b>Inner Exception msg:</b> inner cause", mail)
    End Sub

    Private Shared Sub ReportBoth()
        Dim report As New DataErrorReport(Thrown(), "Example")
        report.ReportToServer()
        report.ReportToEmail("", "", "")
    End Sub

    <Fact> Public Sub AComputerOnTheIgnoreListReportsNothing()
        Using server As New ReportServer
            ' The list is separated by semicolons, and this machine's host name comes second. So a
            ' match does not need to be first, and neither the mail nor the server gets anything.
            Assert.Equal("", ReceiveMail(Sub() InNewDomain(AddressOf ReportBoth, "ErrorReport.ErrorReportServer.SMTPServer", "127.0.0.1",
                                                           "ErrorReport.ErrorReportServer.ComputerNamesToIgnore", "other;" & Dns.GetHostName())))
            Assert.Equal("", server.Read())
        End Using
    End Sub

    Private Shared Sub ReportWebRequest()
        Dim request As New Web.HttpRequest("cart.aspx", "http://localhost/shop/cart.aspx?id=7", "id=7")
        request.Cookies.Add(New Web.HttpCookie("basket", "42"))
        ' This report takes a web context. Here the mail server is passed as an argument instead
        ' of coming from a setting.
        Dim report As New DataErrorReport(Thrown(), "Shop", New Web.HttpContext(request, New Web.HttpResponse(TextWriter.Null)))
        report.ReportToEmail("", "", "127.0.0.1")
    End Sub

    <Fact> Public Sub AWebRequestIsDescribedInTheReport()
        Dim mail As String = ReceiveMail(Sub() InNewDomain(AddressOf ReportWebRequest))
        ' The path and the raw URL appear without the host. Each cookie is listed as its name and
        ' value.
        Assert.Contains("<b>Request Path</b> = /shop/cart.aspx<br>", mail)
        Assert.Contains("<b>Raw URL</b> = /shop/cart.aspx?id=7<br>", mail)
        Assert.Contains("<b>basket</b> = 42<br>", mail)
    End Sub

    ''' <summary>
    ''' Runs in this domain, since nothing is sent. The report text uses CRLF whatever the platform.
    ''' </summary>
    <Fact> Public Sub ToStringSummarizesTheError()
        Dim text As String = New DataErrorReport(Thrown(), "Example").ToString()
        Assert.StartsWith("Exception: " & vbCrLf & "System.ApplicationException: outer failure", text)
        Assert.Contains("Application Name: " & vbCrLf & "Example", text)
    End Sub

    Private Shared Sub CallTheProxy()
        Dim url As String = ConfigurationManager.AppSettings("ErrorReport.ErrorReportServer.URL")
        Using proxy As New ErrorReportServer.WebServerErrorReport
            proxy.Url = url
            ' Starts the call asynchronously, makes the synchronous Version call while it is
            ' pending, and only then ends the first call. The first argument is stored as
            ' ExceptionMessage, as the check below shows.
            Dim pending As IAsyncResult = proxy.BeginDetailedReport("lost", "Example", "", "", "", "", New Version(), New Version(), "Example", 0, Nothing, Nothing)
            AppDomain.CurrentDomain.SetData("result", proxy.Version().ToString() & "," & proxy.EndDetailedReport(pending))
        End Using
    End Sub

    <Fact> Public Sub TheProxyIsAnsweredByTheServer()
        Using server As New ReportServer
            ' The stub answers its own assembly version, and 1 is the first ID in the new server's
            ' file.
            Assert.Equal(GetType(ErrorReportServer.Program).Assembly.GetName().Version.ToString() & ",1", InNewDomain(AddressOf CallTheProxy))
            Assert.Contains("Method: DetailedReport" & vbLf & "ExceptionMessage: lost", server.Read())
        End Using
    End Sub

End Class
