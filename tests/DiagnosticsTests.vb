Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Diagnostics
Imports Xunit

Public Class DiagnosticsTests

    ''' <summary>The lines of the folder's files that contain Text, once the log thread (every 2 s) has written them.</summary>
    Friend Shared Function LinesWith(Folder As String, Pattern As String, Text As String) As String()
        ' Forty attempts 200 ms apart give the writer about eight seconds, which covers several of
        ' its two-second passes. The files are listed and read anew on each attempt because a pass
        ' may create or extend them.
        For Attempt = 1 To 40
            Dim Lines = Directory.GetFiles(Folder, Pattern).SelectMany(AddressOf ReadLines).Where(Function(L) L.Contains(Text)).ToArray()
            If Lines.Length > 0 Then Return Lines
            Thread.Sleep(200)
        Next
        ' When nothing turns up, the result is an empty array rather than an exception, so a
        ' caller such as TraceLine fails at its own Single or assertion.
        Return {}
    End Function

    Friend Shared Function ReadLines(FileName As String) As String()
        ' ReadWrite and Delete sharing let the file be read while the log writer still holds it
        ' open.
        Using Reader As New StreamReader(New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            ' Splitting on both CRLF and LF handles either line ending. Dropping empty entries
            ' means blank lines and a trailing newline give no element.
            Return Reader.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    ''' <summary>
    ''' A request of admin's session through Global's BeginRequest and EndRequest, with Work between
    ''' them. Here the host's pipeline would run them only after an Application_Start that ends at
    ''' the licence refusal, so the application object is handed its request as Mono's pipeline does.
    ''' </summary>
    Private Shared Sub Traced(Page As String, Query As String, Body As String, Optional Work As Action = Nothing, Optional Wait As Integer = 30)
        ' HttpApplicationFactory is internal to System.Web, so its type, its singleton and the
        ' flag that calls for Application_Start are all reached by reflection.
        Dim Factory = GetType(HttpApplication).Assembly.GetType("System.Web.HttpApplicationFactory")
        Dim TheFactory = Factory.GetField("theFactory", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim StartNeeded = Factory.GetField("app_start_needed", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' The current context and the flag's value are saved so the Finally block can restore
        ' both, leaving the host and later tests as they were even when the request throws.
        Dim Previous = HttpContext.Current
        Dim WasNeeded = StartNeeded.GetValue(TheFactory)
        ' The fake POST becomes the current context for this request only, so code that reads
        ' HttpContext.Current sees its URL, body and session cookie.
        HttpContext.Current = New HttpContext(New PostRequest(Page, Query, Body))
        ' Without it, Mono's HttpApplication gives no Request.
        StartNeeded.SetValue(TheFactory, False)
        Try
            Dim App As New Global_asax
            ' SetContext is non-public. It binds the new application object to the fake request's
            ' context, which BeginRequest and EndRequest then read.
            GetType(HttpApplication).GetMethod("SetContext", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(App, {HttpContext.Current})
            ' The handlers are called directly in pipeline order: BeginRequest begins the trace
            ' entry, Work runs inside it, and EndRequest ends it so that its line can be written.
            App.Application_BeginRequest(App, EventArgs.Empty)
            If Work IsNot Nothing Then Work()
            ' The pause gives the request a measurable duration. The default 30 ms is above the 10
            ' ms limit under which lines are skipped, while Wait:=0 stays below it.
            Thread.Sleep(Wait)
            App.Application_EndRequest(App, EventArgs.Empty)
        Finally
            StartNeeded.SetValue(TheFactory, WasNeeded)
            HttpContext.Current = Previous
        End Try
    End Sub

    ''' <summary>The traced line of the request, as tab-separated fields.</summary>
    Private Shared Function TraceLine(Request As String) As String()
        ' The method and URL are matched with a tab on each side, so a query cannot match a longer
        ' one that merely contains it. Single then demands exactly one such line across all trace
        ' files.
        Return LinesWith(HttpContext.Current.Server.MapPath("~/Logs/Trace"), "*.prf", vbTab & Request & vbTab).Single().Split(CChar(vbTab))
    End Function

    <Fact>
    Public Sub ARequestTracedThroughGlobalWritesItsOperationLine()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                ' A fresh GUID in the query tells this run's line apart from lines that earlier
                ' runs left in the trace files.
                Dim Id = Guid.NewGuid().ToString("N")
                Traced("folder.asmx/ContentAsLinks", "probe=" & Id, "{""FolderID"": 1001}")
                Dim Fields = TraceLine("POST /folder.asmx/ContentAsLinks?probe=" & Id)
                ' Field 0 is today's date in dd.MM.yyyy form. Fields 2 to 5 come next, holding the
                ' values listed in the following assertion.
                Assert.Equal(Date.Today.ToString("dd.MM.yyyy"), Fields(0))
                Assert.Equal({"DEMO", HttpContext.Current.Server.MachineName, "Admin", ""}, Fields.Skip(2).Take(4))
                ' Field 6 holds the elapsed milliseconds, which must be at least the 30 ms that
                ' the traced request sleeps.
                Assert.True(CInt(Fields(6)) >= 30)
                ' Fields 7 to 11 are the completion state, the operation, an empty field, the
                ' folder ID taken from the JSON body and the object type.
                Assert.Equal({"peCompleted", "poWebFolderGetContent", "", "1001", "ctFolder"}, Fields.Skip(7).Take(5))
                Assert.Equal("", Fields.Last())
            End Sub, Cookies:=TestUser.SessionCookie("admin"))
    End Sub

    <Fact>
    Public Sub ProfilersTakeTheirOperationFromTheUrlTheBodyOrThePage()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                ' One GUID tags every request below under its own query key, so each TraceLine
                ' call finds exactly its own line.
                Dim Id = Guid.NewGuid().ToString("N")
                ' A card of a reference record: the document profiler leaves it to the reference one.
                Traced("cardform.asmx/Save", "c=" & Id, "{""Obj"": ""{\""Kind\"": \""Ref\"", \""ID\"": 7, \""CompCode\"": \""DEPTS\""}""}")
                ' A document version: the ID and the version number.
                Traced("edocument.asmx/GetVersionData", "d=" & Id, "{""DocumentID"": ""2001"", ""VersionNumber"": 2}")
                ' A body that is not JSON: the operation of the URL with no parameters.
                Traced("folder.asmx/SaveFolder", "f=" & Id, "FolderID=1001")
                ' A page: the operation that the page sets through its profiler, on the entry Global began.
                Traced("folder.aspx", "id=1001&p=" & Id, "",
                       Sub() FolderOperationProfiler.Current.SetOperation(ProfilingOperation.poWebFolderOpenCard, WebSession.Context.Folders.GetFolderByID(1001)))
                ' Requests of 10 ms or less are not written.
                Traced("reference.asmx/GetRecords", "r=" & Id, "{""RefCode"": ""DEPTS""}", Wait:=0)
                ' While tracing is off, Global begins no entry.
                WebServer.RequestTracer.IsEnabled = False
                ' Try/Finally turns tracing back on even if the request throws, because
                ' RequestTracer belongs to the whole server and every later traced request depends
                ' on it.
                Try
                    Traced("folder.asmx/ContentAsLinks", "off=" & Id, "{""FolderID"": 1001}")
                Finally
                    WebServer.RequestTracer.IsEnabled = True
                End Try
                ' This request's line is written after the skipped ones would have been, which the
                ' closing DoesNotContain check relies on.
                Traced("reference.asmx/OpenRecord", "o=" & Id, "{""RefCode"": ""DEPTS"", ""RecID"": ""7""}")
                ' A document page and a custom-work service request.
                Traced("edocument.aspx", "id=2001&e=" & Id, "",
                       Sub() DocumentOperationProfiler.Current.SetOperation(ProfilingOperation.poWebEDocumentOpenCard, WebSession.Context.EDocuments.GetDocumentByID(2001)))
                ' The custom-work ID arrives in the body as a JSON string and still lands in the
                ' ID field.
                Traced("customwork.asmx/Save", "w=" & Id, "{""CustomWorkID"": ""9100""}")
                Traced("factories.asmx/CreatePreconfiguredRecord", "n=" & Id, "{""RefCode"": ""DEPTS""}")

                Dim Card = TraceLine("POST /cardform.asmx/Save?c=" & Id)
                ' For the card of a reference record, field 8 is the reference operation, field 10
                ' the ID 7 from the nested JSON, field 11 the reference type and field 15 the
                ' reference code.
                Assert.Equal({"poWebReferenceSave", "", "7", "ctReference", "", "", "", "DEPTS"}, Card.Skip(8).Take(8))
                Dim Version = TraceLine("POST /edocument.asmx/GetVersionData?d=" & Id)
                ' The document ID comes from the body as a string and lands in field 10. The
                ' version number lands in field 46.
                Assert.Equal({"poWebEDocumentOpenVersion", "2001", "ctEDocument", "2"}, {Version(8), Version(10), Version(11), Version(46)})
                Dim Save = TraceLine("POST /folder.asmx/SaveFolder?f=" & Id)
                ' A body that is not JSON leaves field 10 empty, even though its form field names
                ' a folder.
                Assert.Equal({"poWebFolderSave", "", "ctFolder"}, {Save(8), Save(10), Save(11)})
                Dim Page = TraceLine("POST /folder.aspx?id=1001&p=" & Id)
                ' The operation and object that the page sets replace what the URL alone would
                ' give. Field 26 holds ftInbox, the type of folder 1001.
                Assert.Equal({"poWebFolderOpenCard", "1001", "ctFolder", "ftInbox"}, {Page(8), Page(10), Page(11), Page(26)})
                Dim Open = TraceLine("POST /reference.asmx/OpenRecord?o=" & Id)
                Assert.Equal({"poWebReferenceOpen", "7", "ctReference", "DEPTS"}, {Open(8), Open(10), Open(11), Open(15)})
                Dim DocPage = TraceLine("POST /edocument.aspx?id=2001&e=" & Id)
                Assert.Equal({"poWebEDocumentOpenCard", "2001", "ctEDocument"}, {DocPage(8), DocPage(10), DocPage(11)})
                Dim Work = TraceLine("POST /customwork.asmx/Save?w=" & Id)
                Assert.Equal({"poWebCustTaskSaveCard", "9100", "ctCustomWork"}, {Work(8), Work(10), Work(11)})
                Dim Created = TraceLine("POST /factories.asmx/CreatePreconfiguredRecord?n=" & Id)
                ' The factory request maps to the reference create operation, with the reference
                ' code from the body in field 15.
                Assert.Equal({"poWebReferenceCreate", "ctReference", "DEPTS"}, {Created(8), Created(11), Created(15)})
                ' Their lines would be there by now, written before the later one.
                Assert.DoesNotContain(Directory.GetFiles(HttpContext.Current.Server.MapPath("~/Logs/Trace"), "*.prf").SelectMany(AddressOf ReadLines),
                                      Function(L) L.Contains("?r=" & Id) OrElse L.Contains("?off=" & Id))
            End Sub, Cookies:=TestUser.SessionCookie("admin"))
    End Sub

    <Fact>
    Public Sub ACounterSamplerWritesItsHeaderAndRows()
        Site.Run(
            Sub()
                ' A folder of its own, named by a new GUID, keeps this sampler's CSV apart from
                ' other samplers' files and from earlier runs.
                Dim Folder = Path.Combine(HttpContext.Current.Server.MapPath("~/Logs/Counters"), "sampler-" & Guid.NewGuid().ToString("N"))
                Directory.CreateDirectory(Folder)
                Dim Sampler As New CounterSampler("Server", Folder, 1)
                Sampler.Start()
                Sampler.IsEnabled = True
                ' A minute is the shortest interval the settings take: the timer is made to fire sooner.
                DirectCast(GetType(CounterSampler).GetProperty("FSampleTimer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Sampler), Timers.Timer).Interval = 100
                ' Rows are the lines that contain a semicolon. LinesWith returns once the header
                ' exists, so the loop waits up to about four more seconds for a data row.
                Dim Rows = LinesWith(Folder, "*.csv", ";")
                For Attempt = 1 To 20
                    If Rows.Length > 1 Then Exit For
                    Thread.Sleep(200)
                    Rows = LinesWith(Folder, "*.csv", ";")
                Next
                ' The sampler is stopped and disposed before the assertions, so its timer does not
                ' outlive the test when one of them fails.
                Sampler.Stop()
                Sampler.Dispose()
                ' The header may begin with a byte order mark, which TrimStart removes before the
                ' comparison.
                Assert.Equal("Date;Time;UserCount;CustomWorkCacheEfficiencyCounter;DocumentVersionsCacheEfficiencyCounter;LastUsedAndFavoritesSelectionEfficiencyCounter", Rows(0).TrimStart(ChrW(&HFEFF)))
                Dim Hits = WebServer.CustomWorkCacheHitCounter.Value, Queries = WebServer.CustomWorkCacheQueryCounter.Value
                Dim Values = Rows(1).Split(";"c)
                ' There are six values, one per header column, with the date and time first.
                Assert.Equal(6, Values.Length)
                Assert.Equal(WebServer.UserCountCounter.Value.ToString(), Values(2))
                ' With no queries the column is empty rather than holding a division by zero.
                ' Otherwise it holds hits divided by queries, for example 3 hits of 4 queries
                ' gives 0.75.
                Assert.Equal(If(Queries = 0, "", (Hits / Queries).ToString()), Values(3))
            End Sub)
    End Sub

    <Fact>
    Public Sub ClientLogsWriteTheirLines()
        Site.Run(
            Sub()
                Dim Id = Guid.NewGuid().ToString("N")
                ' A fixed time with 45 ms shows each log's format: the client log writes the
                ' seconds and ".45", while the statistics log writes only hours and minutes.
                Dim At = New Date(2024, 3, 5, 14, 7, 9, 45)
                ' The separator carries its text in the sixth column, between runs of dashes.
                WebServer.ClientLog.WriteSeparator("jdoe-" & Id)
                WebServer.ClientLog.Write(At, "error", "grid", "Failed " & Id, "jdoe", "Agent/1.0")
                WebServer.ClientStatisticsLog.Write(At, "folder.aspx", "open", "toolbar", "T" & Id, "jdoe", "Agent/1.0")
                Dim Logs = HttpContext.Current.Server.MapPath("~/Logs")
                Assert.Equal("3/5/2024" & vbTab & "2:07:09 PM.45" & vbTab & "error" & vbTab & "grid" & vbTab & "Failed " & Id & vbTab & "jdoe" & vbTab & "Agent/1.0",
                             LinesWith(Logs, "ClientLog.*.log", "Failed " & Id).Single())
                ' TrimStart drops a byte order mark in case this line opens its file.
                Assert.Equal("-----------" & vbTab & "-----------" & vbTab & "-" & vbTab & "-----------" & vbTab & "------------" & vbTab & "jdoe-" & Id & vbTab & "------------",
                             LinesWith(Logs, "ClientLog.*.log", "jdoe-" & Id).Single().TrimStart(ChrW(&HFEFF)))
                ' Statistics lines go to the ClientStatistics subfolder, with the user placed
                ' right after the time, before the page. In the client log the user comes after
                ' the message.
                Assert.Equal("3/5/2024" & vbTab & "2:07 PM" & vbTab & "jdoe" & vbTab & "folder.aspx" & vbTab & "open" & vbTab & "toolbar" & vbTab & "T" & Id & vbTab & "Agent/1.0",
                             LinesWith(Path.Combine(Logs, "ClientStatistics"), "ClientStatistic.*.log", "T" & Id).Single().TrimStart(ChrW(&HFEFF)))
            End Sub)
    End Sub

    <Fact>
    Public Sub TheServerLogGetsServerAndSettingsMessagesInItsFormat()
        Site.Run(
            Sub()
                ' Paths under /proc with a fresh GUID do not exist and cannot be made, so folder
                ' creation must fail.
                Dim Id = Guid.NewGuid().ToString("N")
                ' A log folder that can't be made: the error is logged and no folder is given.
                Assert.Equal("", GetType(WebServer).GetMethod("CreateFolderIfNotExists", BindingFlags.NonPublic Or BindingFlags.Static).
                             Invoke(Nothing, {"/proc/" & Id & "/a", "/proc/" & Id & "/b"}))
                ' A failure the settings log.
                Settings.Log.LogException(New Exception("Missing" & Id))
                ' Single requires exactly one server log file in the Logs folder.
                Dim Lines = ReadLines(Directory.GetFiles(HttpContext.Current.Server.MapPath("~/Logs"), "*.WebAccess.log").Single())
                ' Stamp matches a month/day/year date and a 12-hour time, each followed by a tab.
                Dim Stamp = "\d{1,2}/\d{1,2}/\d{4}\t\d{1,2}:\d{2}:\d{2} [AP]M\t"
                ' Two Error lines are expected, one per path. Each names its path, the assembly
                ' with its version and the default page, and ends with an empty field.
                Assert.Equal(2, Lines.Count(Function(L) Regex.IsMatch(L, "^" & Stamp & "Server\tError\t[^\t]*/proc/" & Id & "/[ab][^\t]*\tTelreLorWebAccess, [\d.]+\t/default.aspx\t\t$")))
                ' The settings failure is logged once, with the exception's text in the message
                ' field.
                Assert.Single(Lines, Function(L) Regex.IsMatch(L, "^" & Stamp & "Settings\tError\tSystem.Exception: [^\t]*Missing" & Id & "[^\t]*\t$"))
            End Sub)
    End Sub

End Class

''' <summary>A POST of a body to a page, in admin's session.</summary>
Public Class PostRequest
    Inherits TestRequest

    ''' <summary>
    ''' The body is encoded once and handed back whole by GetPreloadedEntityBody.
    ''' </summary>
    Private ReadOnly FBody As Byte()
    Private ReadOnly FRawUrl As String

    Public Sub New(Page As String, Query As String, Body As String)
        ' Content-Length counts UTF-8 bytes, not characters, so it matches FBody for non-ASCII
        ' bodies too. The headers are passed as one string with '|' between them.
        MyBase.New(Page, Query, New StringWriter(), TestUser.SessionCookie("admin"),
                   "Content-Type: application/json; charset=utf-8|Content-Length: " & Encoding.UTF8.GetByteCount(Body))
        FBody = Encoding.UTF8.GetBytes(Body)
        ' The URL gets a single slash and gets a query part only when Query is not empty, so
        ' "folder.aspx" with "id=1" gives "/folder.aspx?id=1".
        FRawUrl = "/" & Page & If(Query = "", "", "?" & Query)
    End Sub

    ''' <summary>Mono's SimpleWorkerRequest doubles the slash before a web method's name.</summary>
    Public Overrides Function GetRawUrl() As String
        Return FRawUrl
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return "POST"
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return FBody
    End Function

    ''' <summary>
    ''' Answering True together with the preloaded bytes marks the whole body as already read.
    ''' </summary>
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function
End Class
