Imports System.Globalization
Imports System.Reflection
Imports System.Web
Imports TelreLor.WebAccess
Imports Xunit

''' <summary>
''' What Global's Application_Start and WebServer.Start do before the server licence check, then the steps after it, which
''' the refused licence keeps Start from reaching (the private steps through reflection).
''' </summary>
Public Class Startup

    ''' <summary>
    ''' Calls one of WebServer's private shared steps by name. It unwraps TargetInvocationException
    ''' so callers, and Assert.Throws, see the step's own exception.
    ''' </summary>
    Private Shared Function Invoke(Name As String, ParamArray Args As Object()) As Object
        Try
            Return GetType(WebServer).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' The order follows Start. Settings load first, because the session timer, the culture and API
    ''' initialization all read them, and the logs exist before the API starts. The licence check
    ''' must refuse before the later steps run, or this replay would duplicate a real start.
    ''' </summary>
    Public Shared Sub StartBehindLicence()
        ' The handler is registered before any session exists, so sessions ending under the timer
        ' reach Global's handler as they do in a real start.
        AddHandler SessionHelper.OnSessionEnd, AddressOf Global_asax.SessionHelper_OnSessionEnd
        Dim Server = HttpContext.Current.Server
        Invoke("LoadSettings", Server)
        ' The session timeout goes in as whole minutes through CInt; a 20-minute timeout passes
        ' 20.
        SessionHelper.RunTimer(CInt(WebServer.SessionStateSettings.Timeout.TotalMinutes), 30)
        Dim Culture As New CultureInfo(WebServer.AppSettings.DefaultLanguage)
        Invoke("InitializeLogs", Server, Culture)
        API.Application.LoadDependencies(WebServer.AppSettings)
        API.Application.Initialize(WebServer.AppSettings, Server.MapPath("~/SBRSE.config"), Server.MapPath("~/App_Data/"), Nothing,
                                   API.ApplicationMetadataCacheState.None, Culture, WebServer.MemorySettings, "TelreLor.WebAccess")
        ' If a licence ever became available, this assert fails instead of silently running the
        ' steps a second time.
        Assert.Throws(Of API.Exceptions.NoLicenseAvailable)(
            Sub() API.Application.CheckServerLicense(WebServer.AppSettings.DatabaseServer, WebServer.AppSettings.DatabaseName, "WEB_ACCESS"))
        ' Behind the licence check:
        Invoke("LoadAuthenticationProviders")
        Invoke("LoadViewSettings", Server)
        Invoke("InitializeDiagnosticRoutiness", Server)
        API.Reports.SBApplicationPool.Initialize()
        CreateCaches()
        Dim EDocHandlers As New MsOfficeIntegrationLibrary.MsOfficeIntegrationLibrary
        AddHandler API.EDocument.BeforeExport, AddressOf EDocHandlers.DocumentExportHandler
        AddHandler API.EDocument.AfterExport, AddressOf EDocHandlers.DocumentExportHandler
        AddHandler API.EDocument.BeforeImport, AddressOf EDocHandlers.DocumentImportHandler
        AddHandler API.EDocument.AfterImport, AddressOf EDocHandlers.DocumentImportHandler
    End Sub

    ''' <summary>The caches of the telrelor.cache section, made by WebServer.CreateCache.</summary>
    Public Shared Sub CreateCaches()
        ' CreateCache is private and generic; MakeGenericMethod closes it over an Integer key and
        ' each cache's item type.
        Dim Create = GetType(WebServer).GetMethod("CreateCache", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim Factory = GetType(ModelFactory)
        ' Each cache is built from its own entry in WebServer.CacheSettings and stored in
        ' ModelFactory's shared property, where ModelFactory.WorkTreeCache is read later.
        Factory.GetProperty("WorkTreeCache").SetValue(Nothing,
            Create.MakeGenericMethod(GetType(Integer), GetType(WorkTreeCacheItem)).Invoke(Nothing, {WebServer.CacheSettings.CustomWorkTree}))
        Factory.GetProperty("DocumentVersionsCache").SetValue(Nothing,
            Create.MakeGenericMethod(GetType(Integer), GetType(DocumentVersionsCacheItem)).Invoke(Nothing, {WebServer.CacheSettings.DocumentVersionsCache}))
    End Sub

End Class
