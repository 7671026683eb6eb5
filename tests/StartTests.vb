Imports System.IO
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Authentication
Imports Xunit

Public Class StartTests

    ''' <summary>
    ''' Runs the whole Application_Start on a site that has not been started, so the refused
    ''' licence, the log it leaves and a later Application_End can be checked in one place.
    ''' </summary>
    <Fact>
    Public Sub StartEndsAtTheLicenceRefusalAndLogsIt()
        ' The options at the end of the call ask for this test's own site, not yet started, so the
        ' start below is the only one that writes to its Logs folder.
        Site.Run(
            Sub()
                ' Global's Application_Start, handed its request as the host's pipeline does.
                Dim App As New Global_asax
                ' SetContext is non-public on HttpApplication, so reflection binds the current
                ' request's HttpContext to the new instance, as the host does before it raises
                ' application events.
                GetType(HttpApplication).GetMethod("SetContext", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(App, {HttpContext.Current})
                ' The refusal escapes Application_Start as NoLicenseAvailable; Start does not
                ' swallow it.
                Assert.Throws(Of API.Exceptions.NoLicenseAvailable)(Sub() App.Application_Start(App, EventArgs.Empty))
                ' Checked after the throw: the refusal must stop Start before it marks the server
                ' initialized.
                Assert.False(WebServer.IsInitialized)
                ' Single() requires exactly one *.WebAccess.log in the site's Logs folder, so a
                ' second log file or none fails here. The checks below match tab-separated fields,
                ' so a line passes only with the right source and level, not just the right text.
                Dim Log = File.ReadAllLines(Directory.GetFiles(HttpContext.Current.Server.MapPath("~/Logs"), "*.WebAccess.log").Single())
                ' Once, though the logs were set up again by this start.
                Assert.Single(Log, Function(L) L.Contains(vbTab & "Server" & vbTab & "Information" & vbTab & "WebAccess starting..."))
                ' The refusal is logged once at Error level with the exception's full type name
                ' and message, naming WEB_ACCESS, the licence code that Startup also checks.
                Assert.Single(Log, Function(L) L.Contains(vbTab & "Server" & vbTab & "Error" & vbTab & "TelreLor.WebAccess.API.Exceptions.NoLicenseAvailable: No licence is available: WEB_ACCESS"))
                ' No completion line shows that Start stopped at the licence check rather than
                ' running on.
                Assert.DoesNotContain(Log, Function(L) L.Contains("WebAccess start complete."))
                ' Application_End after the refusal: the sessions end (their values go) and Stop stops what there is.
                InRequest("WAUID=ended-with-the-application", Sub()
                    SessionHelper.AssignSessionId()
                    SessionHelper.Session("Basket") = "apples"
                End Sub)
                ' Application_End runs on the same instance after the failed start and must cope
                ' with what that start left behind.
                App.Application_End(App, EventArgs.Empty)
                ' The two-argument Session reads by explicit ID from outside the request; Nothing
                ' shows the value went when the application ended.
                Assert.Null(SessionHelper.Session("Basket", "ended-with-the-application"))
            End Sub, OwnSite:=True, Started:=False)
    End Sub

    ''' <summary>
    ''' Names are looked up exactly as given. "Custom" resolves to a CustomAuthenticationProvider,
    ''' and the alternate for "Windows" is that same instance. A name with no entry throws
    ''' AuthenticationProviderNotFoundException rather than returning Nothing.
    ''' </summary>
    <Fact>
    Public Sub AuthenticationProvidersAreFoundByNameAndTheAlternateDiffersFromThePrimary()
        Site.Run(
            Sub()
                Assert.IsType(Of CustomAuthenticationProvider)(WebServer.AuthenticationProvider("Custom"))
                Assert.Equal("Custom", WebServer.AuthenticationProvider("Custom").Settings.Name)
                Assert.Same(WebServer.AuthenticationProvider("Custom"), WebServer.AlternateAuthenticationProvider("Windows"))
                ' "Windows" has an alternate but no primary entry, so the two lookups can answer
                ' differently for the same name.
                Assert.Throws(Of AuthenticationProviderNotFoundException)(Function() WebServer.AuthenticationProvider("Windows"))
                Assert.Throws(Of AuthenticationProviderNotFoundException)(Function() WebServer.AlternateAuthenticationProvider("custom"))
            End Sub)
    End Sub

    ''' <summary>
    ''' Each check covers one step that Startup.StartBehindLicence runs after the licence check:
    ''' view settings, diagnostic counters, the two model caches, the report pool and the tracer.
    ''' </summary>
    <Fact>
    Public Sub StepsBehindTheCheckLoadViewsCountersCachesAndThePool()
        Site.Run(
            Sub()
                ' Worked: extension "ZIP" at size 16 gives the lower-case name with the size as a
                ' suffix, zip_16.png, under /App_Sprites/Doc.
                Assert.Equal("/App_Sprites/Doc/zip_16.png", Settings.View.ImgByExtension("ZIP", 16))
                Assert.True(Settings.ColumnSettings.EDocumentColumns.ContainsKey("empty"))
                Assert.Contains(WebServer.UserCountCounter, API.Application.DiagnosticCounters("Server"))
                ' StopDisposesTheTracerAndTheSamplersAndClosesThePool expects the same six "Cache"
                ' counters after its rebuild.
                Assert.Equal(6, API.Application.DiagnosticCounters("Cache").Count())
                Assert.NotNull(ModelFactory.WorkTreeCache)
                Assert.NotNull(ModelFactory.DocumentVersionsCache)
                Assert.True(API.Reports.SBApplicationPool.IsOpen)
                Assert.True(WebServer.RequestTracer.IsEnabled)
            End Sub)
        ' Here, outside the site: a ";" list of folder columns gives clones that keep the column's sort settings.
        Dim FileName = Path.GetTempFileName()
        ' The Modified column is renamed to the list "Modified;Changed" in a temp copy of the
        ' site's list-view settings, so Init sees two names for one column.
        File.WriteAllText(FileName, File.ReadAllText(Path.Combine(Site.Folder, "App_Data", "ListViewSettings.Conterra.xml")).
            Replace("<Column Name=""Modified""", "<Column Name=""Modified;Changed"""))
        ' Init rereads the column settings from the given file, outside Site.Run.
        Settings.ColumnSettings.Init(FileName)
        ' The file is deleted right after Init, so Init must have read it fully before returning.
        File.Delete(FileName)
        ' "Changed", the second name in the list, gets its own entry.
        Dim Changed = DirectCast(Settings.ColumnSettings.FolderColumns("Changed"), Settings.ColumnDescribe)
        ' The clone keeps the original column's sort settings: SortHeader stays "Modified", not
        ' "Changed", with priority 2 and descending as the default.
        Assert.Equal({"Modified", "2", "False"}, {Changed.SortHeader, Changed.SortPriority, CStr(Changed.SortAscendingByDefault)})
    End Sub

    <Fact>
    Public Sub StopDisposesTheTracerAndTheSamplersAndClosesThePool()
        Site.Run(
            Sub()
                ' Server is kept so the Finally can still map paths and rebuild after Stop.
                Dim Server = HttpContext.Current.Server
                Dim Id = Guid.NewGuid().ToString("N")
                Try
                    ' As a start with counters enabled leaves them.
                    For Each Sampler In WebServer.CounterSampler
                        ' Each sampler is started and enabled, so Stop has running samplers to
                        ' turn off.
                        Sampler.Start()
                        Sampler.IsEnabled = True
                    Next
                    ' Taken before Stop, so the checks look at the exact objects Stop acted on;
                    ' ToList fixes the set of samplers.
                    Dim Tracer = WebServer.RequestTracer, Samplers = WebServer.CounterSampler.ToList()
                    ' A fresh GUID makes this test's trace lines unique among the other tests'
                    ' lines in the shared .prf files.
                    Tracer.Log.LogString("before " & Id)
                    WebServer.Stop()
                    ' This write happens after Stop has disposed the tracer; the checks below show
                    ' it never reaches a .prf file.
                    Tracer.Log.LogString("after " & Id)
                    Assert.False(API.Reports.SBApplicationPool.IsOpen)
                    Assert.All(Samplers, Sub(S) Assert.False(S.IsEnabled))
                    ' Exactly one "before" line shows that Stop flushed the tracer's log.
                    Assert.Single(DiagnosticsTests.LinesWith(Server.MapPath("~/Logs/Trace"), "*.prf", "before " & Id))
                    ' The pause gives any delayed write time to land, so a missing "after" line is
                    ' not just a matter of timing.
                    Threading.Thread.Sleep(2500)
                    Assert.Empty(Directory.GetFiles(Server.MapPath("~/Logs/Trace"), "*.prf").SelectMany(AddressOf DiagnosticsTests.ReadLines).Where(Function(L) L.Contains("after " & Id)))
                    ' The samplers' headers, flushed by their logs' disposal.
                    Assert.Equal(2, Directory.GetFiles(Server.MapPath("~/Logs/Counters"), "*.csv").
                                 Count(Function(F) DiagnosticsTests.ReadLines(F).Any(Function(L) L.Contains("Date;Time;"))))
                Finally
                    ' What later tests need: the diagnostics objects and the pool, as the start makes them.
                    GetType(WebServer).GetMethod("InitializeDiagnosticRoutiness", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {Server})
                    ' The Finally runs even when a check fails, so the next tests in the same site
                    ' still find the diagnostics objects and an open pool.
                    API.Reports.SBApplicationPool.Initialize()
                End Try
                ' Still six after InitializeDiagnosticRoutiness ran again, so the rebuild replaced
                ' the cache counters instead of adding a second set.
                Assert.Equal(6, API.Application.DiagnosticCounters("Cache").Count())
            End Sub)
    End Sub

End Class
