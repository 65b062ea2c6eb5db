' Wraps a remote SOAP error-reporting service so that callers can send an exception's message,
' source, stack trace and target, together with client IP, OS, runtime and application versions,
' and get back the server's string reply. Each service operation comes as one blocking method and
' a Begin/End pair for asynchronous use. A Begin call returns an IAsyncResult that must later be
' handed to the matching End method. All calls go through the inherited SoapHttpClientProtocol,
' which posts to the Url set in the constructor.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace ErrorReportServer
    
    ''' <summary>
    ''' The binding name and namespace here must match the service's description, because the SOAP
    ''' actions and element namespaces on each method below are built from the same namespace.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WebServerErrorReportSoap", [Namespace]:="http://tempuri.org/ErrorReportServer/Service1")>  _
    Public Class WebServerErrorReport
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' This is only the default endpoint. Callers can assign Url after construction to send
            ' reports elsewhere, and every later call uses the new value.
            Me.Url = "http://errors.example/errorreport.asmx"
        End Sub
        
        ''' <summary>
        ''' Document/literal wrapped style serialises the arguments as child elements of one wrapper
        ''' element named after the operation. Element order follows this method's parameter list.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ErrorReportServer/Service1/DetailedReport", RequestNamespace:="http://tempuri.org/ErrorReportServer/Service1", ResponseNamespace:="http://tempuri.org/ErrorReportServer/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DetailedReport(ByVal ExceptionMessage As String, ByVal ExceptionSource As String, ByVal ExceptionStackTrace As String, ByVal ExceptionTarget As String, ByVal IP As String, ByVal OS As String, ByVal RuntimeVersion As System.Version, ByVal ApplicationVersion As System.Version, ByVal ApplicationName As String, ByVal ParentErrorID As Integer) As String
            ' Invoke finds this method's SOAP metadata by the name "DetailedReport", so the
            ' argument array must list values in exactly the declared parameter order. It blocks
            ' until the reply arrives, and a server fault surfaces as a SoapException.
            Dim results() As Object = Me.Invoke("DetailedReport", New Object() {ExceptionMessage, ExceptionSource, ExceptionStackTrace, ExceptionTarget, IP, OS, RuntimeVersion, ApplicationVersion, ApplicationName, ParentErrorID})
            ' The first result element holds the operation's return value.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Sends the same request without blocking. The callback runs when the reply is ready, and
        ''' asyncState is passed through untouched for the caller's own use.
        ''' </summary>
        Public Function BeginDetailedReport(ByVal ExceptionMessage As String, ByVal ExceptionSource As String, ByVal ExceptionStackTrace As String, ByVal ExceptionTarget As String, ByVal IP As String, ByVal OS As String, ByVal RuntimeVersion As System.Version, ByVal ApplicationVersion As System.Version, ByVal ApplicationName As String, ByVal ParentErrorID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("DetailedReport", New Object() {ExceptionMessage, ExceptionSource, ExceptionStackTrace, ExceptionTarget, IP, OS, RuntimeVersion, ApplicationVersion, ApplicationName, ParentErrorID}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits for the call started by BeginDetailedReport if it is still running. Any error from
        ''' that call is raised here rather than in the Begin method.
        ''' </summary>
        Public Function EndDetailedReport(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Same payload as DetailedReport, with an extra AddDescription value placed just before
        ''' ParentErrorID.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ErrorReportServer/Service1/DetailedReportWithNotice", RequestNamespace:="http://tempuri.org/ErrorReportServer/Service1", ResponseNamespace:="http://tempuri.org/ErrorReportServer/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DetailedReportWithNotice(ByVal ExceptionMessage As String, ByVal ExceptionSource As String, ByVal ExceptionStackTrace As String, ByVal ExceptionTarget As String, ByVal IP As String, ByVal OS As String, ByVal RuntimeVersion As System.Version, ByVal ApplicationVersion As System.Version, ByVal ApplicationName As String, ByVal AddDescription As String, ByVal ParentErrorID As Integer) As String
            ' AddDescription sits tenth in the array, so it lines up with its position in the
            ' parameter list.
            Dim results() As Object = Me.Invoke("DetailedReportWithNotice", New Object() {ExceptionMessage, ExceptionSource, ExceptionStackTrace, ExceptionTarget, IP, OS, RuntimeVersion, ApplicationVersion, ApplicationName, AddDescription, ParentErrorID})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginDetailedReportWithNotice(ByVal ExceptionMessage As String, ByVal ExceptionSource As String, ByVal ExceptionStackTrace As String, ByVal ExceptionTarget As String, ByVal IP As String, ByVal OS As String, ByVal RuntimeVersion As System.Version, ByVal ApplicationVersion As System.Version, ByVal ApplicationName As String, ByVal AddDescription As String, ByVal ParentErrorID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The array order must match BeginInvoke's lookup of the synchronous method's
            ' parameters, so AddDescription stays tenth here as well.
            Return Me.BeginInvoke("DetailedReportWithNotice", New Object() {ExceptionMessage, ExceptionSource, ExceptionStackTrace, ExceptionTarget, IP, OS, RuntimeVersion, ApplicationVersion, ApplicationName, AddDescription, ParentErrorID}, callback, asyncState)
        End Function
        
        Public Function EndDetailedReportWithNotice(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Version takes no parameters and is returned untyped, so callers must cast or inspect the
        ''' Object they receive.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ErrorReportServer/Service1/Version", RequestNamespace:="http://tempuri.org/ErrorReportServer/Service1", ResponseNamespace:="http://tempuri.org/ErrorReportServer/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Version() As Object
            ' New Object(-1) {} has an upper bound of -1, which makes it an empty array for an
            ' operation with no arguments.
            Dim results() As Object = Me.Invoke("Version", New Object(-1) {})
            Return results(0)
        End Function
        
        Public Function BeginVersion(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Version", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndVersion(ByVal asyncResult As System.IAsyncResult) As Object
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return results(0)
        End Function
    End Class
    
    ''' <summary>
    ''' This type has no members, so an instance carries no data. Because it shares the name Version
    ''' within this namespace, the report methods write System.Version in full to mean the
    ''' framework's version type.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/ErrorReportServer/Service1")>  _
    Public Class Version
    End Class
End Namespace
