Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.Hosting
Imports TelreLor.WebAccess
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts a copy of the site (src/ and the server stand-in's seed) in an ASP.NET application
''' domain, and runs test bodies inside it, each in a request of its own.
''' </summary>
Public Class Site

    Private Shared FHost As Runner
    Private Shared FFolder As String

    ''' <summary>The folder of the hosted copy of the site.</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            Host()
            Return FFolder
        End Get
    End Property

    Private Shared Function Host() As Runner
        If FHost Is Nothing Then FHost = CreateHost(FFolder)
        Return FHost
    End Function

    ''' <summary>A new copy of the site in an application domain of its own.</summary>
    Private Shared Function CreateHost(ByRef SiteFolder As String) As Runner
        Dim Repo = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim Root = Path.Combine(Path.GetTempPath(), "webaccess-tests-" & Guid.NewGuid().ToString("N"))
        SiteFolder = Path.Combine(Root, "src")
        CopyFolder(Path.Combine(Repo, "src"), SiteFolder)
        Directory.CreateDirectory(Path.Combine(Root, "stubs"))
        File.Copy(Path.Combine(Repo, "stubs", "ServerData.json"), Path.Combine(Root, "stubs", "ServerData.json"))
        For Each Dll In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            Dim Target = Path.Combine(SiteFolder, "bin", Path.GetFileName(Dll))
            If Not File.Exists(Target) Then File.Copy(Dll, Target)
        Next
        Return DirectCast(ApplicationHost.CreateApplicationHost(GetType(Runner), "/", SiteFolder), Runner)
    End Function

    Private Shared Sub CopyFolder(Source As String, Target As String)
        Directory.CreateDirectory(Target)
        For Each FileName In Directory.GetFiles(Source)
            File.Copy(FileName, Path.Combine(Target, Path.GetFileName(FileName)))
        Next
        For Each SubFolder In Directory.GetDirectories(Source)
            Dim Name = Path.GetFileName(SubFolder)
            If Name <> "obj" AndAlso Name <> "Logs" AndAlso Name <> "users" Then CopyFolder(SubFolder, Path.Combine(Target, Name))
        Next
    End Sub

    ''' <summary>
    ''' Runs the body in a request for the page, with the query and the cookies
    ''' ("name=value;..."); the server has been started up to its licence check and past it.
    ''' With OwnSite, in a copy of the site of its own, which the shared one never sees; with
    ''' Started False, one that nothing has started.
    ''' </summary>
    Public Shared Sub Run(Body As Action, Optional Page As String = "default.aspx", Optional Query As String = "",
                          Optional Cookies As String = "", Optional Headers As String = "", Optional OwnSite As Boolean = False,
                          Optional Started As Boolean = True)
        Dim Failure = If(OwnSite, CreateHost(Nothing), Host()).Run(Body, Page, Query, Cookies, Headers, Started)
        If Failure IsNot Nothing Then Throw New Xunit.Sdk.XunitException(Failure)
    End Sub

End Class

''' <summary>Runs test bodies inside the site's application domain.</summary>
Public Class Runner
    Inherits MarshalByRefObject

    Private Shared FStarted As Boolean

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Run(Body As Action, Page As String, Query As String, Cookies As String, Headers As String, Start As Boolean) As String
        Try
            Using Writer As New StringWriter()
                HttpContext.Current = New HttpContext(New TestRequest(Page, Query, Writer, Cookies, Headers))
                If Start AndAlso Not FStarted Then
                    Startup.StartBehindLicence()
                    FStarted = True
                End If
                Body()
            End Using
            Return Nothing
        Catch ex As Exception
            Return ex.ToString()
        Finally
            HttpContext.Current = Nothing
        End Try
    End Function
End Class

''' <summary>A request with cookies and other headers ("name=value" pairs separated by ";" and "|").</summary>
Public Class TestRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly FCookies As String
    Private ReadOnly FHeaders As Dictionary(Of String, String)

    Public Sub New(Page As String, Query As String, Output As TextWriter, Cookies As String, Headers As String)
        MyBase.New(Page, Query, Output)
        FCookies = Cookies
        FHeaders = Headers.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(H) H.Split({":"c}, 2)).ToDictionary(Function(H) H(0).Trim(), Function(H) H(1).Trim(), StringComparer.OrdinalIgnoreCase)
    End Sub

    Public Overrides Function GetKnownRequestHeader(Index As Integer) As String
        If Index = HeaderCookie AndAlso FCookies <> "" Then Return FCookies
        Dim Value As String = Nothing
        If FHeaders.TryGetValue(GetKnownRequestHeaderName(Index), Value) Then Return Value
        Return MyBase.GetKnownRequestHeader(Index)
    End Function

    Public Overrides Function GetUnknownRequestHeader(Name As String) As String
        Dim Value As String = Nothing
        If FHeaders.TryGetValue(Name, Value) Then Return Value
        Return MyBase.GetUnknownRequestHeader(Name)
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return FHeaders.Where(Function(H) GetKnownRequestHeaderIndex(H.Key) < 0).Select(Function(H) {H.Key, H.Value}).ToArray()
    End Function

    ''' <summary>The path and the query as a real request gives them (Mono's puts a second slash before the path info).</summary>
    Public Overrides Function GetRawUrl() As String
        Dim Query = GetQueryString()
        Return GetUriPath() & If(String.IsNullOrEmpty(Query), "", "?" & Query)
    End Function

    Public Overrides Function GetRemoteAddress() As String
        Return "127.0.0.1"
    End Function
End Class

''' <summary>Signs a seeded user in for the request's session, as the login page would.</summary>
Public Class TestUser

    ''' <summary>The cookie of a session of its own for the login.</summary>
    Public Shared Function SessionCookie(Login As String) As String
        Return "WAUID=session-" & Login
    End Function

    ''' <summary>Signs in (once per session) the login whose password is the seed's; the request must carry SessionCookie(Login).</summary>
    Public Shared Function SignIn(Login As String, Password As String) As API.Context
        Dim Context = WebSession.Context
        If Context Is Nothing Then Context = WebSession.Login(Login, Password, API.AuthenticationMethod.Custom)
        Return Context
    End Function

End Class
