Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A real ASP.NET application, created in process with ApplicationHost on a temporary site folder
''' (Site.config as its web.config, the test assemblies in bin/). Run hands a shared method to the
''' application's domain and calls it inside a request for run.aspx, served by HostPage, so the
''' code sees HttpContext.Current, its Cache, Server.MapPath, the session, cookies and the form.
''' Cookies that a response sets are sent with the following requests.
''' </summary>
Public Class WebHost
    Inherits MarshalByRefObject

    Private Shared _instance As WebHost
    Private ReadOnly _cookies As New Dictionary(Of String, String)

    Public Shared ReadOnly Property Instance As WebHost
        Get
            If _instance Is Nothing Then
                Dim site As String = Path.Combine(Path.GetTempPath(), "teltadex-site-" & Guid.NewGuid().ToString("N"))
                Dim bin As String = Path.Combine(site, "bin")
                Directory.CreateDirectory(bin)
                For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
                    IO.File.Copy(file, Path.Combine(bin, Path.GetFileName(file)))
                Next
                IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Site.config"), Path.Combine(site, "web.config"))
                IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ShopSettings.config"), Path.Combine(site, "ShopSettings.config"))
                _instance = CType(ApplicationHost.CreateApplicationHost(GetType(WebHost), "/", site), WebHost)
            End If
            Return _instance
        End Get
    End Property

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs action in a request for run.aspx?query, a form POST when form is given, as userName when
    ''' one is given, and returns what it returns. An exception it throws is thrown here.
    ''' </summary>
    Public Function Run(ByVal action As Func(Of UI.Page, Object), Optional ByVal query As String = "",
                        Optional ByVal form As String = Nothing, Optional ByVal userName As String = Nothing) As Object
        HostPage.Action = action
        HostPage.UserName = userName
        HostPage.Result = Nothing
        HostPage.Failure = Nothing
        Dim request As New WorkerRequest(query, form, Me)
        HttpRuntime.ProcessRequest(request)
        request.Done.WaitOne()
        If HostPage.Failure IsNot Nothing Then Throw HostPage.Failure
        Return HostPage.Result
    End Function

    Private Class WorkerRequest
        Inherits SimpleWorkerRequest

        Public ReadOnly Done As New ManualResetEvent(False)
        Private ReadOnly _form As Byte()
        Private ReadOnly _host As WebHost

        Public Sub New(ByVal query As String, ByVal form As String, ByVal host As WebHost)
            MyBase.New("run.aspx", query, New StringWriter())
            If form IsNot Nothing Then _form = Encoding.UTF8.GetBytes(form)
            _host = host
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return If(_form Is Nothing, "GET", "POST")
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return _form
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            Select Case index
                Case HeaderContentType
                    If _form IsNot Nothing Then Return "application/x-www-form-urlencoded"
                Case HeaderContentLength
                    If _form IsNot Nothing Then Return _form.Length.ToString()
                Case HeaderCookie
                    Return String.Join("; ", _host._cookies.Values)
            End Select
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
            If index = HeaderSetCookie Then KeepCookie(value)
            MyBase.SendKnownResponseHeader(index, value)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
            If String.Equals(name, "Set-Cookie", StringComparison.OrdinalIgnoreCase) Then KeepCookie(value)
            MyBase.SendUnknownResponseHeader(name, value)
        End Sub

        Private Sub KeepCookie(ByVal header As String)
            Dim pair As String = header.Split(";"c)(0)
            _host._cookies(pair.Split("="c)(0)) = pair
        End Sub

        Public Overrides Sub EndOfRequest()
            MyBase.EndOfRequest()
            Done.Set()
        End Sub
    End Class

End Class

''' <summary>The page that serves run.aspx in the host: it runs the action handed to WebHost.Run.</summary>
Public Class HostPage
    Inherits UI.Page
    Implements SessionState.IRequiresSessionState

    Public Shared Action As Func(Of UI.Page, Object)
    Public Shared UserName As String
    Public Shared Result As Object
    Public Shared Failure As Exception

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        If UserName IsNot Nothing Then
            Context.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(UserName), New String() {})
            Thread.CurrentPrincipal = Context.User
        End If
        Try
            Result = Action(Me)
        Catch ex As Exception
            Failure = ex
        End Try
    End Sub
End Class
