' Stand-in for the web server: builds the HttpRequest (and HttpContext, set as current) that a web
' server hands over for a query string and a url-encoded form posted to it.
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.Hosting

Public Class WebServer
    Inherits SimpleWorkerRequest

    Private ReadOnly body As Byte()

    ' The application's virtual and physical paths, which a web server gives the AppDomain it runs in.
    Shared Sub New()
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", Directory.GetCurrentDirectory)
    End Sub

    Private Sub New(ByVal Query As String, ByVal Form As String)
        MyBase.New("default.aspx", Query, TextWriter.Null)
        body = Encoding.UTF8.GetBytes(Form)
    End Sub

    Public Shared Function Request(ByVal Query As String, ByVal Form As String) As HttpRequest
        HttpContext.Current = New HttpContext(New WebServer(Query, Form))
        Return HttpContext.Current.Request
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return "POST"
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        If index = HeaderContentType Then Return "application/x-www-form-urlencoded"
        If index = HeaderContentLength Then Return body.Length.ToString
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return body
    End Function
End Class
