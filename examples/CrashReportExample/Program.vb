Imports Mirinex.Util.CrashReport.Library

' Reports a caught exception with an inner one: prints the report, sends it to the error report
' server that ErrorReport.ErrorReportServer.URL names, and mails it through the SMTP server given as
' the argument. Under Mono, System.Web replaces the settings once a report is sent, so the mail's
' server is an argument here.
Module Program

    Sub Main(ByVal args As String())
        Try
            Try
                Throw New InvalidOperationException("The example's inner cause")
            Catch inner As Exception
                Throw New ApplicationException("The example failed", inner)
            End Try
        Catch ex As Exception
            Dim report As New DataErrorReport(ex, "CrashReportExample")
            Console.WriteLine(report.ToString())
            report.ReportToServer()
            report.ReportToEmail("", "", If(args.Length > 0, args(0), ""))
            Console.WriteLine("Reported to the server and by mail.")
        End Try
    End Sub

End Module
