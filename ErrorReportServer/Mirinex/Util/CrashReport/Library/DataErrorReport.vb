Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Web.Mail

Imports System.Text
Imports System.web
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Net
Imports System.Net.Sockets

Namespace Mirinex.Util.CrashReport.Library

Public Class DataErrorReport

#Region "Special"

  'progress delegates
  Public Event ProgressChanged(ByVal sender As Object, ByVal Progress As Integer)
  ''' <summary>
  ''' Raised with short status texts such as "Preparing data", "Sending data" and "Done." alongside
  ''' ProgressChanged. ProgressChanged starts at 0, rises from 20 and ends at 100.
  ''' </summary>
  Public Event CurrentActionChanged(ByVal sender As Object, ByVal Description As String)

  ''' <summary>
  ''' These are the last-resort sender, recipient and SMTP server that ReportToEmail uses when both
  ''' the argument and the matching app setting are empty.
  ''' </summary>
  Private _defaultEmailFrom As String = "error@errors.example"
  Private _defaultEmailTo As String = "error@errors.example"
  Private _defaultSMTPServer As String = "mail.errors.example"


  ''' <summary>
  ''' Host name that isClientToIgnore compares against the list. It stays empty when the DNS lookup
  ''' fails, and then no client is ignored.
  ''' </summary>
  Private _myComputerName As String = ""
  Private _ex As Exception
  Private _ip As String
  Private _OS As String
  Private _runtimeVersion As System.Version
  Private _applicationVersion As System.Version
  Private _applicationName As String
  ''' <summary>
  ''' Request details in two forms: plain text for ReportToServer and HTML-encoded markup for
  ''' ReportToEmail. Both stay empty unless the HttpContext constructor fills them.
  ''' </summary>
  Private _addDescription As String = ""
  Private _addDescriptionHTML As String = ""

  Private _httpContext As HttpContext
  ''' <summary>
  ''' Starts as an empty array so isClientToIgnore can read Length even when no setting exists.
  ''' </summary>
  Private _ComputerNamesToIgnore() As String = {}

#End Region

#Region "Properties"

  Public ReadOnly Property ApplicationName() As String
    Get
      Return _applicationName
    End Get
  End Property

  Public ReadOnly Property Exception() As Exception
    Get
      Return _ex
    End Get
  End Property

  Public ReadOnly Property IP() As String
    Get
      Return _ip
    End Get
  End Property

  Public ReadOnly Property OS() As String
    Get
      Return _OS
    End Get
  End Property

  Public ReadOnly Property RuntimeVersion() As System.Version
    Get
      Return _runtimeVersion
    End Get
  End Property

  Public ReadOnly Property applicationVersion() As System.Version
    Get
      Return _applicationVersion
    End Get
  End Property

  ''' <summary>
  ''' Both versions are read directly. The constructors assign either the real versions or, if the
  ''' lookups throw, 0.0.0.0.
  ''' </summary>
  Overrides Function ToString() As String
    Dim sb As New StringBuilder(1024)
    sb.Append("Exception: ")
    sb.Append(ControlChars.CrLf)
    sb.Append(Exception)
    sb.Append(ControlChars.CrLf)
    sb.Append(ControlChars.CrLf)

    sb.Append("Application Name: ")
    sb.Append(ControlChars.CrLf)
    sb.Append(ApplicationName)
    sb.Append(ControlChars.CrLf)
    sb.Append(ControlChars.CrLf)

    sb.Append("Application Version: ")
    sb.Append(ControlChars.CrLf)
    sb.Append(applicationVersion.ToString)
    sb.Append(ControlChars.CrLf)
    sb.Append(ControlChars.CrLf)

    sb.Append("Runtime Version: ")
    sb.Append(ControlChars.CrLf)
    sb.Append(RuntimeVersion.ToString())
    sb.Append(ControlChars.CrLf)
    sb.Append(ControlChars.CrLf)

    sb.Append("Local IP: ")
    sb.Append(ControlChars.CrLf)
    sb.Append(IP)
    sb.Append(ControlChars.CrLf)
    sb.Append(ControlChars.CrLf)

    sb.Append("Local OperationSystem: ")
    sb.Append(ControlChars.CrLf)
    sb.Append(OS)
    sb.Append(ControlChars.CrLf)
    sb.Append(ControlChars.CrLf)
    Return sb.ToString
  End Function

#End Region

#Region "Construction"

  Sub New(ByVal exc As Exception, ByVal ApplicationName As String)

    InitIgnoreClientList()


    _ex = exc
    _applicationName = ApplicationName
    Try
      _ip = GetLocalSystemIPAdress()
    Catch ex As Exception
      _ip = ""
    End Try

    Try
      _OS = System.Environment.OSVersion.Platform.ToString()
      _runtimeVersion = System.Environment.Version
      _applicationVersion = System.Reflection.Assembly.GetEntryAssembly().GetName().Version
    Catch ex As Exception
      _runtimeVersion = New System.Version(0, 0, 0, 0)
      _applicationVersion = New System.Version(0, 0, 0, 0)
    End Try


  End Sub
  ''' <summary>
  ''' The context must be set before CreateAddDescriptionOfRequest runs, because that method reads
  ''' the request, cache and application state without checking for Nothing. The application version
  ''' comes from the entry assembly, then the calling assembly, then the executing assembly.
  ''' </summary>
  Sub New(ByVal exc As Exception, ByVal ApplicationName As String, ByVal context As HttpContext)

    InitIgnoreClientList()
    _httpContext = context
    CreateAddDescriptionOfRequest()

    _ex = exc
    _applicationName = ApplicationName
    Try
      _ip = GetLocalSystemIPAdress()
    Catch ex As Exception
      _ip = ""
    End Try

    _OS = System.Environment.OSVersion.Platform.ToString()
    _runtimeVersion = System.Environment.Version
    Try

      If System.Reflection.Assembly.GetEntryAssembly() IsNot Nothing Then
        _applicationVersion = System.Reflection.Assembly.GetEntryAssembly().GetName().Version
      Else
        If System.Reflection.Assembly.GetCallingAssembly() IsNot Nothing Then
          _applicationVersion = System.Reflection.Assembly.GetCallingAssembly().GetName().Version
        Else
          _applicationVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        End If
      End If

    Catch ex As Exception
      _applicationVersion = New System.Version(0, 0, 0, 0)
    End Try

  End Sub

  ''' <summary>
  ''' The setting is split on semicolons, so "PC1;PC2" gives two names. An empty or missing setting
  ''' leaves the list empty.
  ''' </summary>
  Private Sub InitIgnoreClientList()
    Try
      _myComputerName = System.Net.Dns.GetHostName()
    Catch ex As Exception
      _myComputerName = ""
    End Try

    'detect which computers should be avoided from reporting
    Dim namesToBeIgnored As String = GetConfigString("ErrorReport.ErrorReportServer.ComputerNamesToIgnore")
    Try
      If namesToBeIgnored <> "" Then
        _ComputerNamesToIgnore = namesToBeIgnored.Split(";"c)
      End If
    Catch ex As Exception
      _ComputerNamesToIgnore = New String() {}
    End Try
  End Sub

  ''' <summary>
  ''' Returns True only when the host name was found and appears in the configured list.
  ''' </summary>
  Public Function isClientToIgnore() As Boolean
    If _myComputerName = "" Then
      'when error retrieving the name, we report (in case we wanted to avoid some client, we don't have much choice)
      Return False
    End If

    If (_ComputerNamesToIgnore.Length = 0) Then
      Return False
    End If

    ' Array.IndexOf reports "not found" as the lower bound minus one, which is -1 for this
    ' zero-based array. Matching uses exact string equality, so "pc1" does not match "PC1".
    If Array.IndexOf(_ComputerNamesToIgnore, _myComputerName) = _ComputerNamesToIgnore.GetLowerBound(0) - 1 Then
      Return False
    End If
    Return True
  End Function

#End Region

#Region "Functions"

  Public Sub ReportToServer()

    If isClientToIgnore() Then
      Exit Sub
    End If

    RaiseEvent ProgressChanged(Me, 0)
    RaiseEvent CurrentActionChanged(Me, "Preparing data")
    ' count is the depth plus 2. For an exception with one inner exception the depth is 2 and
    ' count is 4, so each step adds Int(80/4)=20. Progress reads 20 and then 40 before the final
    ' 100.
    Dim count As Integer = ExceptionDepth() + 2 'Root cause + current exception.

    Dim url As String = GetConfigString("ErrorReport.ErrorReportServer.URL") 'read first: under Mono, the proxy replaces the settings
    Dim es As New ErrorReportServer.WebServerErrorReport
    ' When the setting is empty, the service proxy keeps its built-in URL.
    If url <> "" Then es.Url = url
    Dim ex As Exception = Exception
    Dim Progress As Integer = 20

    ' Each call receives the previous call's result as its last argument, starting from 0. A
    ' non-numeric result makes CInt throw, and that ends the loop.
    Dim res As String = "0"

    RaiseEvent CurrentActionChanged(Me, "Sending data")
    While ex IsNot Nothing
      Try
        RaiseEvent ProgressChanged(Me, Progress)

        ' Moves from the outermost exception inward, making one service call per level. Each call
        ' sends the same plain-text request description.
        res = es.DetailedReportWithNotice(ex.Message, ex.Source, ex.StackTrace, If(ex.TargetSite Is Nothing, "", ex.TargetSite.ToString), _
        IP, OS, RuntimeVersion, applicationVersion, _applicationName, _
        _addDescription, CInt(res))

        ex = ex.InnerException
        Progress = Progress + Int(80 / count)
      Catch e As Exception
        ' Any failure, in the call or in the conversion, skips the remaining inner exceptions
        ' rather than retrying.
        ex = Nothing
      End Try
    End While
    ' Runs after the loop whether sending finished or stopped early.
    es.Dispose()
    RaiseEvent ProgressChanged(Me, 100)
    RaiseEvent CurrentActionChanged(Me, "Done.")
  End Sub

  ''' <summary>
  ''' Empty strings mean "use configuration". No SMTP login is passed, so the settings decide
  ''' whether authentication is used.
  ''' </summary>
  Public Sub ReportToEmail(ByVal emailFrom As String, ByVal emailTo As String, ByVal smtpServer As String)
    ReportToEmail(emailFrom, emailTo, smtpServer, "", "")
  End Sub
  Public Sub ReportToEmail(ByVal emailFrom As String, ByVal emailTo As String, ByVal smtpServer As String, ByVal SmtpLogin As String, ByVal smtpPassword As String)
    If isClientToIgnore() Then
      Exit Sub
    End If


    ' Each value falls back from the argument to the app setting, then to the default field. Login
    ' and password have no default, so when neither is supplied the mail is sent without
    ' authentication.
    If smtpServer = "" Then
      smtpServer = GetConfigString("ErrorReport.ErrorReportServer.SMTPServer")
    End If
    If smtpServer = "" Then
      smtpServer = _defaultSMTPServer
    End If

    If SmtpLogin = "" Then
      SmtpLogin = GetConfigString("ErrorReport.ErrorReportServer.SMTPLogin")
    End If
    If smtpPassword = "" Then
      smtpPassword = GetConfigString("ErrorReport.ErrorReportServer.SMTPPassword")
    End If


    If emailFrom = "" Then
      emailFrom = GetConfigString("ErrorReport.ErrorReportServer.SendFromEmail")
    End If
    If emailFrom = "" Then
      emailFrom = _defaultEmailFrom
    End If
    If emailTo = "" Then
      emailTo = GetConfigString("ErrorReport.ErrorReportServer.SendToEmail")
    End If
    If emailTo = "" Then
      emailTo = _defaultEmailTo
    End If


    RaiseEvent ProgressChanged(Me, 0)
    RaiseEvent CurrentActionChanged(Me, "Preparing data")
    Dim Progress As Integer = 20

    'create the text to send
    Dim Message As String = ""
    ' The body covers only the outer exception and its first inner exception, with every text
    ' HTML-encoded. The versions are not encoded because Version.ToString produces only digits and
    ' dots.
    If Exception IsNot Nothing Then
      Message = Message + "<b>Exception source:</b> " & HttpUtility.HtmlEncode(Exception.Source) & "<br>"
      Message = Message + "<b>Exception msg:</b> " & HttpUtility.HtmlEncode(Exception.Message) & "<br>"
      Message = Message + "<b>Exception stack:</b> " & HttpUtility.HtmlEncode(Exception.StackTrace) & "<br>"
      If Exception.TargetSite IsNot Nothing Then
        Message = Message + "<b>Exception target site:</b> " & HttpUtility.HtmlEncode(Exception.TargetSite.Name) & "<br>"
      End If
      Message = Message + "<br><b>Exception ToString :</b> " & HttpUtility.HtmlEncode(Exception.ToString) & "<br>"
    End If
    If Exception IsNot Nothing AndAlso Exception.InnerException IsNot Nothing Then
      Message = Message + "<b>Inner Exception source:</b> " & HttpUtility.HtmlEncode(Exception.InnerException.Source) & "<br>"
      Message = Message + "<b>Inner Exception msg:</b> " & HttpUtility.HtmlEncode(Exception.InnerException.Message) & "<br>"
      Message = Message + "<b>Inner Exception stack:</b> " & HttpUtility.HtmlEncode(Exception.InnerException.StackTrace) & "<br>"
      If Exception.InnerException.TargetSite IsNot Nothing Then
        Message = Message + "<b>Inner Exception target site:</b> " & HttpUtility.HtmlEncode(Exception.InnerException.TargetSite.Name) & "<br>"
      End If
    End If

    Message = Message + "<br>" & vbNewLine

    Message = Message + "<b>IP:</b> " & HttpUtility.HtmlEncode(IP) & "<br>"
    Message = Message + "<b>OS:</b> " & HttpUtility.HtmlEncode(OS) & "<br>"
    Message = Message + "<b>RuntimeVersion:</b> " & RuntimeVersion.ToString & "<br>"
    Message = Message + "<b>ApplicationName:</b> " & HttpUtility.HtmlEncode(ApplicationName) & "<br>"
    Message = Message + "<b>ApplicationVersion:</b> " & applicationVersion.ToString & "<br>"

    'now the aditional request description is added
    Message = Message + "<br>" & vbNewLine
    ' This text was encoded when it was built, so it is appended unchanged. It is empty when the
    ' constructor without an HttpContext was used.
    Message = Message + _addDescriptionHTML

    RaiseEvent CurrentActionChanged(Me, "Sending data")
    Try
      RaiseEvent ProgressChanged(Me, Progress)
      Dim mail As New MailMessage
      mail.From = emailFrom
      mail.To = emailTo
      mail.Subject = "Error in " & ApplicationName
      mail.Body = Message
      mail.BodyFormat = MailFormat.Html

      ' These fields are CDO configuration settings that System.Web.Mail passes on.
      ' Authentication, with the credentials, is turned on only when a login is known.
      If SmtpLogin <> "" Then
        ' Use SMTP authentication
        mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1")
        mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", SmtpLogin)
        mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", smtpPassword)
      Else
        mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "0")
      End If
      ' SmtpServer is shared static state, so it is set just before Send.
      SmtpMail.SmtpServer = smtpServer

      ' Send failures are swallowed, so callers still see progress reach 100 and "Done." even when
      ' nothing was delivered.
      SmtpMail.Send(mail)

    Catch sendEx As Exception
    End Try
    RaiseEvent ProgressChanged(Me, 100)
    RaiseEvent CurrentActionChanged(Me, "Done.")
  End Sub


#End Region

#Region "helpful functions"
  Private Function ExceptionDepth() As Integer
    Return (CountExceptionDepth(Exception, 0))
  End Function

  ''' <summary>
  ''' Counts the chain recursively. Nothing gives 0, a single exception gives 1, and an exception
  ''' with one inner exception gives 2.
  ''' </summary>
  Private Function CountExceptionDepth(ByVal ex As Exception, ByVal Depth As Integer) As Integer
    If ex Is Nothing Then Return Depth
    Depth = Depth + 1
    If Not (ex.InnerException Is Nothing) Then
      Return CountExceptionDepth(ex.InnerException, Depth)
    Else
      Return Depth
    End If
  End Function


  ''' <summary>
  ''' Returns the first address in the host's DNS entry that is not 127.0.0.1. The constructors
  ''' catch lookup errors and use an empty string instead.
  ''' </summary>
  Private Function GetLocalSystemIPAdress() As String
    Dim str As String = System.Net.Dns.GetHostName
    Dim ipEntry As IPHostEntry = Dns.GetHostByName(str)
    Dim addr As IPAddress() = ipEntry.AddressList


    Dim i As Integer
    For i = 0 To addr.GetUpperBound(0)
      If addr(i).ToString.Trim = "127.0.0.1" Then
        Continue For
      Else
        Return (addr(i).ToString)
      End If
    Next
  End Function


#End Region

#Region "AddDescription functions"

  ''' <summary>
  ''' Rebuilds both descriptions from scratch in a fixed order: host and request identity first,
  ''' then each collection as a group with a title.
  ''' </summary>
  Private Sub CreateAddDescriptionOfRequest()
    _addDescription = ""
    _addDescriptionHTML = ""
    AddItemToAddDescription("Computer", System.Net.Dns.GetHostName)
    AddItemToAddDescription("Request Path", _httpContext.Request.Path)
    AddItemToAddDescription("Raw URL", _httpContext.Request.RawUrl)

    AddNameValueCollectionToAddDescription("Request Headers", _httpContext.Request.Headers)
    AddNameValueCollectionToAddDescription("Cookie Headers", _httpContext.Request.Cookies)
    AddNameValueCollectionToAddDescription("Server variables", _httpContext.Request.ServerVariables)
    AddNameValueCollectionToAddDescription("App Cache", _httpContext.Cache)
    AddNameValueCollectionToAddDescription("Applications objects", _httpContext.Application)
    ' Session keys are turned into DictionaryEntry items so the IEnumerable overload can print
    ' them. With no session, Nothing is passed, and enumerating it throws inside that overload,
    ' leaving only the group title and a blank line.
    AddNameValueCollectionToAddDescription("Session objects", If(_httpContext.Session Is Nothing, Nothing, From key As String In _httpContext.Session Select New DictionaryEntry(key, _httpContext.Session(key))))
  End Sub

  Private Sub AddItemToAddDescription(ByVal item As String, ByVal value As String)
    _addDescription += item & " = " & value & vbNewLine
    ' The HTML copy encodes both the name and the value, so request text appears literally in the
    ' email rather than being read as markup.
    _addDescriptionHTML += "<b>" & HttpUtility.HtmlEncode(item) & "</b> = " & HttpUtility.HtmlEncode(value) + "<br>" & vbNewLine

  End Sub
  Private Sub AddLineToAddDescription()
    _addDescription += vbNewLine
    _addDescriptionHTML += "<br>" & vbNewLine

  End Sub

  Private Sub AddTextToAddDescription(ByVal value As String)
    _addDescription += value + vbNewLine
    _addDescriptionHTML += HttpUtility.HtmlEncode(value) + "<br>" & vbNewLine

  End Sub

  ''' <summary>
  ''' The overload is chosen by the collection's static type; headers and server variables use this
  ''' one. An exception on any entry ends that group early, but the closing blank line is still
  ''' written.
  ''' </summary>
  Public Function AddNameValueCollectionToAddDescription(ByVal GroupName As String, ByVal oColl As NameValueCollection) As String
    AddTextToAddDescription(GroupName)
    '// Get Collection keys
    Dim sKey As String
    Try

      For Each sKey In oColl
        AddItemToAddDescription(sKey, oColl(sKey))
      Next
    Catch ex As Exception

    End Try
    AddLineToAddDescription()
  End Function

  ''' <summary>
  ''' Used for the cache and the session. Each item must be a DictionaryEntry, and a Nothing value
  ''' makes ToString throw and stops the group at that entry.
  ''' </summary>
  Public Function AddNameValueCollectionToAddDescription(ByVal GroupName As String, ByVal oColl As IEnumerable) As String
    AddTextToAddDescription(GroupName)
    '// Get Collection keys
    Dim sKey As DictionaryEntry

    Try
      For Each sKey In oColl
        AddItemToAddDescription(sKey.Key.ToString, sKey.Value.ToString)
      Next
    Catch ex As Exception

    End Try
    AddLineToAddDescription()
  End Function

  Public Function AddNameValueCollectionToAddDescription(ByVal GroupName As String, ByVal oColl As HttpApplicationState) As String
    AddTextToAddDescription(GroupName)
    '// Get Collection keys
    Dim sKey As String
    Try
      For Each sKey In oColl
        ' Values are converted with ToString, so an entry holding Nothing ends the group at that
        ' key.
        AddItemToAddDescription(sKey, oColl(sKey).ToString)
      Next
    Catch ex As Exception

    End Try
    AddLineToAddDescription()
  End Function

  Public Function AddNameValueCollectionToAddDescription(ByVal GroupName As String, ByVal oColl As HttpCookieCollection) As String
    AddTextToAddDescription(GroupName)
    Try
      '// Get Collection keys
      Dim sKey As String
      For Each sKey In oColl
        ' Reports each cookie's Value. For a cookie with several values, that is the combined
        ' string.
        AddItemToAddDescription(sKey, oColl(sKey).Value.ToString)
      Next
    Catch ex As Exception

    End Try
    AddLineToAddDescription()
  End Function

#End Region


#Region "Configuration file"


  ''' <summary>
  ''' AppSettings returns Nothing for a missing key, and the exception from calling ToString on it
  ''' is caught. Missing and empty settings therefore both read as an empty string.
  ''' </summary>
  Public Shared Function GetConfigString(ByVal str As String) As String
    Dim returnValue As String = ""
    Try
      returnValue = System.Configuration.ConfigurationSettings.AppSettings(str).ToString
    Catch ex As Exception
      returnValue = ""
    End Try

    Return returnValue
  End Function

#End Region

End Class

End Namespace
