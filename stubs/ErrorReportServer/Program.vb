' Stand-in for the maker's error report web service. It answers, on loopback, the SOAP 1.1 calls
' of the proxy ErrorReportServer.WebServerErrorReport: DetailedReport and DetailedReportWithNotice
' append the report's fields to a file and answer its new error ID, a running number; Version
' answers this program's version.
' Usage: mono ErrorReportServer.exe [port, 8731] [file, reports.txt]
Public Module Program

    Private ReadOnly Service As XNamespace = "http://tempuri.org/ErrorReportServer/Service1"
    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"

    Sub Main(ByVal args As String())
        Dim port As String = If(args.Length > 0, args(0), "8731")
        Dim file As String = If(args.Length > 1, args(1), "reports.txt")
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Answering on http://127.0.0.1:" & port & "/, reports go to " & Path.GetFullPath(file))
        Do
            Answer(listener.GetContext(), file)
        Loop
    End Sub

    Public Sub Answer(ByVal context As HttpListenerContext, ByVal file As String)
        Dim request As XElement = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Elements().First()
        Dim name As String = request.Name.LocalName
        Dim result As String
        Select Case name
            Case "Version"
                result = GetType(Program).Assembly.GetName().Version.ToString()
            Case "DetailedReport", "DetailedReportWithNotice"
                result = Store(request, file).ToString()
            Case Else
                context.Response.StatusCode = 400
                context.Response.Close()
                Return
        End Select
        Dim response As XDocument =
            <?xml version="1.0" encoding="utf-8"?>
            <soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" xmlns:xsd="http://www.w3.org/2001/XMLSchema">
                <soap:Body>
                    <<%= Service + (name & "Response") %>>
                        <<%= Service + (name & "Result") %> xsi:type="xsd:string"><%= result %></>
                    </>
                </soap:Body>
            </soap:Envelope>
        context.Response.ContentType = "text/xml; charset=utf-8"
        response.Save(context.Response.OutputStream)
        context.Response.Close()
    End Sub

    Private Function Store(ByVal report As XElement, ByVal file As String) As Integer
        SyncLock Service
            Dim id As Integer = 1
            If IO.File.Exists(file) Then id += IO.File.ReadAllLines(file).Count(Function(line) line.StartsWith("ErrorID: "))
            Dim record As New Text.StringBuilder("ErrorID: " & id & Environment.NewLine & "Method: " & report.Name.LocalName & Environment.NewLine)
            For Each field As XElement In report.Elements()
                record.AppendLine(field.Name.LocalName & ": " & field.Value)
            Next
            IO.File.AppendAllText(file, record.ToString() & Environment.NewLine)
            Return id
        End SyncLock
    End Function

End Module
