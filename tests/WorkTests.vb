Imports System.IO
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Management
Imports Xunit

''' <summary>
''' Jobs and tasks: their cards with the work tree, attachments through the link clipboard,
''' report parameters with the wizard and dialog models, and the profiling of work requests. The
''' seed's family of task 3201 (job 3202, its subtask 3203) and the works 3210, 3211 and 3212 are
''' these tests' own. The bodies run in the site's domain and capture nothing.
''' </summary>
Public Class WorkTests

    ''' <summary>
    ''' Built once and shared by every test in the class that signs in as admin.
    ''' </summary>
    Private Shared ReadOnly Admin As String = TestUser.SessionCookie("admin")
    ''' <summary>
    ''' Document 2002 and folder 1001 get attached below, while document 2999 never does.
    ''' </summary>
    Private Shared ReadOnly Links As Models.Link() = {New Models.Link(2002, "EDOC", ""), New Models.Link(1001, "FOL", ""), New Models.Link(2999, "EDOC", "")}

    <Fact>
    Public Sub WorkCardsShareTheFamilysTreeEntryUntilTheFamilyChanges()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Factory = WebSession.ModelFactory
                ' The cache's query and hit counters are read as a baseline, so every check below
                ' counts only this test's lookups.
                Dim Queries = WebServer.CustomWorkCacheQueryCounter, Hits = WebServer.CustomWorkCacheHitCounter
                Dim Q = Queries.Value, H = Hits.Value
                Dim Card = Function(ID As Integer, Type As API.ObjectType) DirectCast(Factory.GetObjectModel(ID, Type), Models.CustomWorkModel)
                ' Counted checks how many queries and hits were added since the baseline.
                Dim Counted = Sub(Queried As Integer, Hit As Integer)
                                  Assert.Equal(Q + Queried, Queries.Value)
                                  Assert.Equal(H + Hit, Hits.Value)
                              End Sub
                ' The family's tree: task 3201 holds job 3202, which holds subtask 3203.
                Const Tree = "<WorkTree><Task ID=""3201"" Subject=""Prepare the budget"" State=""S""><Job ID=""3202"" Subject=""Prepare the budget"" State=""D"" Performer=""102"">" &
                             "<Task ID=""3203"" Subject=""Collect the figures"" State=""I"" /></Job></Task></WorkTree>"

                ' The main task misses; its job and its subtask hit the family's entry.
                Dim Task = DirectCast(Card(3201, API.ObjectType.Task), Models.TaskModel)
                ' The first lookup of the family misses and builds the entry: one query, no hit.
                Assert.Equal(Tree, Task.WorkTree)
                Counted(1, 0)
                ' A Nothing Performers compares as ""; the observers' IDs are joined with commas.
                Assert.Equal({"REVIEW", "302", "", "102", "Q3J5cHRvIHBsdWctaW4="},
                             {Task.StandardRouteCode, CStr(Task.StandardRouteId), If(Task.Performers Is Nothing, "", "performers"), String.Join(",", Task.Observers.Select(Function(O) O.ID)), Task.PluginName})
                Dim Job = DirectCast(Card(3202, API.ObjectType.Job), Models.JobModel)
                Assert.Equal(Tree, Job.WorkTree)
                Assert.Equal({"Cognitive", "Done", "102", "3201", "REVIEW"}, {Job.Kind.ToString(), Job.JobState.ToString(), CStr(Job.PerformerID), CStr(Job.TaskID), Job.LeadTaskStandartRouteCode})
                Assert.Equal(Tree, Card(3203, API.ObjectType.Task).WorkTree)
                ' Worked: three cards make three queries; the job and the subtask found the entry
                ' the main task built, so two hits.
                Counted(3, 2)

                ' A change in the family refreshes the entry once.
                WebSession.Context.Tasks.GetTaskByID(3203).Save()
                Assert.Equal(Tree, Card(3202, API.ObjectType.Job).WorkTree)
                ' The job's lookup misses once and rebuilds the entry: four queries, still two
                ' hits.
                Counted(4, 2)
                Assert.Equal(Tree, Card(3201, API.ObjectType.Task).WorkTree)
                ' The main task then hits the rebuilt entry: five queries, three hits.
                Counted(5, 3)

                ' A card without the tree, an active job and a running task leave the cache alone.
                Assert.Null(DirectCast(Factory.GetObjectModel(3202, API.ObjectType.Job, ModelType:=ModelType.Card), Models.JobModel).WorkTree)
                Assert.Contains("<Job ID=""3001""", Card(3001, API.ObjectType.Job).WorkTree)
                Assert.Contains("<Task ID=""3103""", Card(3101, API.ObjectType.Task).WorkTree)
                ' Counters are unchanged at five and three: the plain card, active job 3001 and
                ' running task 3101 never touched the cache, though 3001 and 3101 still got trees.
                Counted(5, 3)

                ' The notification reads kind and importance as single letters, and the initiator
                ' and performer as display names.
                Dim Notification As New Models.JobNotification(WebSession.Context.Jobs.GetJobByID(3202))
                Assert.Equal({"C", "L", "Administrator", "John Doe"}, {Notification.JobKind, Notification.Importance, Notification.Initiator, Notification.Performer})
            End Sub, Cookies:=Admin)
    End Sub

    <Fact>
    Public Sub ASubtaskOfTheTaskItselfIsItsChildInTheTreeOfTheFamilysCards()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Tree = Function(ID As Integer) DirectCast(WebSession.ModelFactory.GetObjectModel(ID, API.ObjectType.Task), Models.CustomWorkModel).WorkTree
                Const Subtree = "<Task ID=""3210"" Subject=""Gather the signed copies"" State=""I""><Task ID=""3212"" Subject=""Sort the signed copies"" State=""I"" />"
                Assert.Contains(Subtree, Tree(3210))
                ' Both 3210 and its own subtask 3212 show 3212 nested as 3210's child.
                Assert.Contains(Subtree, Tree(3212))
            End Sub, Cookies:=Admin)
    End Sub

    <Fact>
    Public Sub AWorksGlobalLockGoesWithItsContextWhenTheUserSignsInAgain()
        Site.Run(
            Sub()
                ' The lock is taken through the context of the first sign-in.
                Assert.True(TestUser.SignIn("jdoe", "secret").Tasks.GetTaskByID(3210).GlobalLock.TryLock())
                ' A fresh Login gives a new context, which does not see that lock as held.
                Assert.False(WebSession.Login("jdoe", "secret", API.AuthenticationMethod.Custom).Tasks.GetTaskByID(3210).GlobalLock.IsLocked)
            End Sub, Cookies:=TestUser.SessionCookie("jdoe"))
    End Sub

    <Fact>
    Public Sub ClipboardLinksAreAttachedUnderTheWorksLockAndDetached()
        Dim Jdoe = TestUser.SessionCookie("jdoe")
        ' jdoe locks job 3211 in a separate session, so admin's paste below meets a held lock.
        Site.Run(Sub() Assert.True(TestUser.SignIn("jdoe", "secret").Jobs.GetJobByID(3211).GlobalLock.TryLock()), Cookies:=Jdoe)
        Try
            Site.Run(Sub()
                         TestUser.SignIn("admin", "admin")
                         ' CopyLinks reports all three links, including 2999, which is never
                         ' attached.
                         Assert.Equal(3, Utils.CopyLinks(Links))
                         ' The job is locked by jdoe, so nothing is attached.
                         Assert.Equal(0, Utils.PasteLinksToJob(3211))
                     End Sub, Cookies:=Admin)
        Finally
            ' The unlock sits in a Finally, so the steps below and later tests never meet a job
            ' still locked by jdoe.
            Site.Run(Sub() Assert.True(TestUser.SignIn("jdoe", "secret").Jobs.GetJobByID(3211).GlobalLock.TryUnlock()), Cookies:=Jdoe)
        End Try
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Message As String = Nothing
                Utils.DeleteLinksFromJob(3211, Utils.MakeLinksList(Links), Message)
                ' Nothing is attached yet, so the message lists all three links in the order
                ' given.
                Assert.Equal("Not attached: 2002, 1001, 2999", Message)

                ' The missing document is not attached; the works are unlocked afterwards.
                Utils.CopyLinks(Links)
                ' Two of the three attach; 2999 does not.
                Assert.Equal(2, Utils.PasteLinksToJob(3211))
                Assert.Equal(2, Utils.PasteLinksToTask(3210))
                ' After pasting, no lock is left held on either work.
                Assert.False(WebSession.Context.Jobs.GetJobByID(3211).GlobalLock.IsLocked)
                Assert.False(WebSession.Context.Tasks.GetTaskByID(3210).GlobalLock.IsLocked)

                ' Delete returns the number detached; the message lists only the links that were
                ' not attached.
                Assert.Equal(2, Utils.DeleteLinksFromJob(3211, Utils.MakeLinksList(Links), Message))
                Assert.Equal("Not attached: 2999", Message)
                Assert.Equal(2, Utils.DeleteLinksFromTask(3210, Utils.MakeLinksList(Links.Take(2)), Message))
                ' Both links were attached, so the message is empty.
                Assert.Equal("", Message)
                Utils.DeleteLinksFromTask(3210, Utils.MakeLinksList(Links.Take(1)), Message)
                ' 2002 was just detached from the task, so deleting it again only reports it.
                Assert.Equal("Not attached: 2002", Message)
            End Sub, Cookies:=Admin)
    End Sub

    <Fact>
    Public Sub ReportParametersComeFromTheSettingsOrTheDialogWithWizardAndDialogModels()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Reports = Settings.Extension.ReportsSettings
                ' Flattens each parameter to "Name:Caption:Type:Default" so whole lists compare as
                ' strings.
                Dim Describe = Function(Params As List(Of API.ReportAskableParam)) Params.Select(Function(P) String.Join(":", P.Name, P.Caption, P.Type, P.DefaultValue))
                ' Budget's parameters come from the extension settings: Year defaults to 2027,
                ' Department has no default.
                Assert.Equal({"Year:Budget year:Integer:2027", "Department:Department:Reference:"}, Describe(Reports.GetReportParams(WebSession.Context, "Budget")))
                ' The Contracts parameters are asked of ReportFactory.
                Assert.Equal({"From:From:Date:", "To:To:Date:", "Department:Department:Reference:"}, Describe(API.ReportFactory.GetReportParams(WebSession.Context, "Contracts")))
                Assert.Null(Reports.GetReportParams(WebSession.Context, "Turnover"))
                ' Turnover gives Nothing while an unknown report gives an empty list, so callers
                ' must handle both.
                Assert.Empty(Reports.GetReportParams(WebSession.Context, "Unknown"))

                Dim Dialog As New Models.DialogModel(New API.Dialog(21, Reports("Contracts").DialogName, "Report period"))
                ' The JSON carries the dialog's generated InstanceID, its name from the Contracts
                ' settings, Type 10 and ID 21.
                Assert.Equal("{""InstanceID"":""" & Dialog.InstanceID & """,""FType"":0,""Name"":""ReportPeriod"",""Caption"":""Report period"",""Width"":0,""Height"":0," &
                             """TabsHtml"":"""",""FormHtml"":"""",""FormJS"":"""",""FormData"":"""",""Actions"":"""",""IsNew"":false,""Type"":10,""ID"":21}", Dialog.Serialize())
                Dim Wizard As New API.Wizard(7, "NEWCONTRACT", "New contract") With {.CurrentStepIndex = 1}
                ' Expected JSON for a wizard step: the step's title, type and description sit
                ' beside the wizard's code, name and current index, with Type 11 and ID 7.
                Assert.Equal("{""Code"":""NEWCONTRACT"",""Name"":""New contract"",""CurrentStepIndex"":1,""CurrentStepTitle"":""Parties"",""CurrentStepType"":0," &
                             """CurrentStepDescription"":""Choose the parties"",""IsNew"":false,""Type"":11,""ID"":7}",
                             New Models.WizardModel(New API.WizardStep(Wizard, "Parties", API.WizardStep.WizardStepType.Form, "Choose the parties")).Serialize())
            End Sub, Cookies:=Admin)
    End Sub

    ''' <summary>In the site: the request traced as Global.asax does, with the service's work between its start and end.</summary>
    Private Shared Sub Trace(Service As Action)
        TestUser.SignIn("admin", "admin")
        ' The entry is kept in the request's Items under "TraceEntity", as Global.asax does, and
        ' taken back from there for EndRequest.
        HttpContext.Current.Items("TraceEntity") = WebServer.RequestTracer.BeginRequest(HttpContext.Current.Request.RawUrl, "POST")
        Service()
        Threading.Thread.Sleep(30)
        WebServer.RequestTracer.EndRequest(DirectCast(HttpContext.Current.Items("TraceEntity"), Diagnostics.RequestTraceEntry))
    End Sub

    ''' <summary>The .prf line of the request whose URL holds the marker, split at the tabs.</summary>
    Private Shared Function TraceLine(Marker As String) As String()
        ' Polls up to 50 times at 200 ms, about ten seconds, because trace lines can reach the
        ' files after the request has ended.
        For Attempt = 1 To 50
            For Each FileName In Directory.GetFiles(Path.Combine(Site.Folder, "Logs", "Trace"), "*.prf")
                ' FileShare.ReadWrite lets the file be read while the tracer still holds it open
                ' for writing.
                Using Reader As New StreamReader(New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    ' Lines may end in CRLF or LF; blank entries are dropped before the marker is
                    ' searched.
                    Dim Line = Reader.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(Function(L) L.Contains(Marker))
                    If Line IsNot Nothing Then Return Line.Split(CChar(vbTab))
                End Using
            Next
            Threading.Thread.Sleep(200)
        Next
        ' Failing with the marker names which request's line never appeared.
        Throw New Xunit.Sdk.XunitException("No trace line for " & Marker)
    End Function

    <Fact>
    Public Sub TracedWorkRequestsRecordTheOperationTheWorkTypeAndTheRoute()
        ' Fields: 4 the user, 8 the operation, 10 + n the operation's parameter n (0 ID, 1 type, 6 route type, 7 route name, 35 route code).
        Dim M = Guid.NewGuid().ToString("N")
        Site.Run(Sub() Trace(Sub() Diagnostics.CustomWorkOperationProfiler.Current.SetOperation(Diagnostics.ProfilingOperation.poWebWorkOpen, WebSession.Context.Jobs.GetJobByID(3001))),
                 Page:="Job.asmx/GetJob", Query:="id=3001&m=1" & M, Cookies:=Admin)
        ' Worked: for job 3001 the fields read user Admin, operation poWebWorkOpen, ID 3001, type
        ' ctJob, hard route Approval with code APPROVAL.
        Dim Line = TraceLine("m=1" & M)
        Assert.Equal({"Admin", "poWebWorkOpen", "3001", "ctJob", "wrtHard", "Approval", "APPROVAL"}, {Line(4), Line(8), Line(10), Line(11), Line(16), Line(17), Line(45)})

        ' The service's own URL decides the operation and the type.
        Site.Run(Sub() Trace(Sub() Diagnostics.CustomWorkOperationProfiler.Current.SetOperation(Diagnostics.ProfilingOperation.poWebWorkOpen, WebSession.Context.Tasks.GetTaskByID(3201))),
                 Page:="Task.asmx/GetWorkTreeHtml", Query:="id=3201&m=2" & M, Cookies:=Admin)
        ' Under Task.asmx/GetWorkTreeHtml the operation becomes poWebTaskTreeBuild, although
        ' poWebWorkOpen was set; the type is ctTask and the ID, route type and route code stay
        ' empty.
        Line = TraceLine("m=2" & M)
        Assert.Equal({"poWebTaskTreeBuild", "", "ctTask", "", ""}, {Line(8), Line(10), Line(11), Line(16), Line(45)})

        Site.Run(Sub() Trace(Sub() Diagnostics.CustomWorkOperationProfiler.Current.SetOperation(Diagnostics.ProfilingOperation.poWebWorkOpen, WebSession.Context.Tasks.GetTaskByID(3201))),
                 Page:="Task.aspx", Query:="id=3201&m=3" & M, Cookies:=Admin)
        Line = TraceLine("m=3" & M)
        ' Under Task.aspx the set operation stands and the task's soft route Review, with code
        ' REVIEW, is recorded.
        Assert.Equal({"poWebWorkOpen", "3201", "ctTask", "wrtSoft", "Review", "REVIEW"}, {Line(8), Line(10), Line(11), Line(16), Line(17), Line(45)})
    End Sub

End Class
