Imports System.Xml
Imports SBRSE.Server

Namespace API

    ''' <summary>
    ''' A work: a task or one of its jobs. The works of one family (a main task, its subtasks
    ''' and their jobs) share one work tree.
    ''' </summary>
    Public MustInherit Class CustomWork
        Inherits EncryptedDataObject

        ''' <summary>
        ''' Several names share a value: Running, InProcess and Active are all 1, and Done and
        ''' Completed are both 2. A test such as State = WorkState.Running is therefore true for any
        ''' of the synonyms.
        ''' </summary>
        Public Enum WorkState
            Init = 0
            Running = 1
            InProcess = 1
            Active = 1
            Done = 2
            Completed = 2
            Aborted = 3
            Continued = 4
            Controlled = 5
        End Enum

        Public Enum WorkImportance
            Low = 0
            Normal = 1
            High = 2
        End Enum

        Public Enum WorkRouteType
            Soft = 0
            Hard = 1
        End Enum

        Friend Sub New(Data As ObjectData, Context As Context)
            MyBase.New(Data, Context)
        End Sub

        Protected Function Number(Name As String) As Integer
            Dim Result As Integer
            ' Missing or non-integer text gives 0. The ID properties below use 0 as "none", as
            ' FamilyID's > 0 test shows.
            Return If(Integer.TryParse(Text(Name), Result), Result, 0)
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return Subject
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return Text("Subject")
            End Get
        End Property

        Public ReadOnly Property State As WorkState
            Get
                Return CType(SBRSE.Data.WorkStateConv.FromString(FData.Value("State")), WorkState)
            End Get
        End Property

        Public ReadOnly Property Importance As WorkImportance
            Get
                ' The codes "H" and "L" are matched in any case. Any other text gives Normal.
                Select Case Text("Importance").ToUpperInvariant()
                    Case "H" : Return WorkImportance.High
                    Case "L" : Return WorkImportance.Low
                    Case Else : Return WorkImportance.Normal
                End Select
            End Get
        End Property

        Public ReadOnly Property Deadline As Date
            Get
                Return DateValue(FData.Value("Deadline"))
            End Get
        End Property

        Public ReadOnly Property Initiator As User
            Get
                ' Falls back to Author when the stored initiator ID is missing, does not parse, or
                ' names no user. GetUserByID returns Nothing in each of those cases.
                Return If(OwnerContext.Users.GetUserByID(FData.Value("Initiator")), Author)
            End Get
        End Property

        Public ReadOnly Property LeaderJobID As Integer
            Get
                Return Number("LeaderJob")
            End Get
        End Property

        Public ReadOnly Property LeaderTaskID As Integer
            Get
                Return Number("LeaderTask")
            End Get
        End Property

        Public ReadOnly Property MainTaskID As Integer
            Get
                Return Number("MainTask")
            End Get
        End Property

        ''' <summary>The standard route of the family's task, or Nothing for a free route.</summary>
        Public MustOverride ReadOnly Property StandardRoute As StandardRoute

        Public ReadOnly Property IsStandardRouted As Boolean
            Get
                ' This evaluates StandardRoute on each call, and for a job that also looks up its
                ' task.
                Return StandardRoute IsNot Nothing
            End Get
        End Property

        ''' <summary>The ID of the family's main task.</summary>
        Friend ReadOnly Property FamilyID As Integer
            Get
                ' Uses the stored main task when set, then a job's own task, then the work itself.
                ' Job 40 of task 7 with no MainTask gives 7; subtask 9 with MainTask 3 gives 3.
                If MainTaskID > 0 Then Return MainTaskID
                If Type = ObjectType.Job Then Return DirectCast(Me, Job).TaskID
                Return ID
            End Get
        End Property

        ''' <summary>The works of the family: its tasks, then the jobs of those tasks.</summary>
        Private Function Family() As List(Of ObjectData)
            Dim Main = FamilyID
            ' The store lock keeps the object list stable across both scans. Each scan is made
            ' concrete with ToList before the lock is released.
            SyncLock OwnerContext.Store
                Dim Tasks = OwnerContext.Store.Objects.Where(
                    Function(O) O.Type = "TASK" AndAlso (O.ID = Main OrElse CStr(O.Value("MainTask")) = CStr(Main))).ToList()
                Dim TaskIDs = Tasks.Select(Function(T) CStr(T.ID)).ToList()
                ' Jobs are taken only when their "Task" value is one of the family's task IDs; a
                ' job of another task is left out.
                Return Tasks.Concat(OwnerContext.Store.Objects.Where(
                    Function(O) O.Type = "JOB" AndAlso TaskIDs.Contains(CStr(O.Value("Task"))))).ToList()
            End SyncLock
        End Function

        Public ReadOnly Property TaskFamilyLastModifyDate As Date
            Get
                ' Takes the latest "Modified" of any work in the family. DefaultIfEmpty supplies
                ' this work's own Modified when the family holds no records.
                Return Family().Select(Function(O) DateValue(O.Value("Modified"))).DefaultIfEmpty(Modified).Max()
            End Get
        End Property

        ''' <summary>The tree of the family's tasks and jobs: each task with its jobs and subtasks.</summary>
        Public ReadOnly Property WorkTree As XmlDocument
            Get
                Dim Works = Family()
                Dim Doc As New XmlDocument
                Dim Root = Doc.AppendChild(Doc.CreateElement("WorkTree"))
                ' The root is the main task's record. If the store lacks it, AddWorks returns at
                ' once and the document holds only an empty WorkTree element.
                AddWorks(Doc, Root, Works, Works.FirstOrDefault(Function(W) W.ID = FamilyID))
                Return Doc
            End Get
        End Property

        Private Sub AddWorks(Doc As XmlDocument, Parent As XmlNode, Works As List(Of ObjectData), Work As ObjectData)
            If Work Is Nothing Then Return
            ' Recursion builds the subtree: each node is appended under Parent, and then its
            ' children are added beneath it.
            Dim Node = DirectCast(Parent.AppendChild(Doc.CreateElement(If(Work.Type = "TASK", "Task", "Job"))), XmlElement)
            Node.SetAttribute("ID", CStr(Work.ID))
            Node.SetAttribute("Subject", CStr(If(Work.Value("Subject"), "")))
            Node.SetAttribute("State", CStr(If(Work.Value("State"), "")))
            If Work.Type = "JOB" Then Node.SetAttribute("Performer", CStr(If(Work.Value("Performer"), "")))
            Dim WorkID = CStr(Work.ID)
            ' Children of a work are, first, the jobs of a task. Second, tasks whose LeaderJob is
            ' this ID. Third, tasks whose LeaderTask is this ID and whose LeaderJob is 0 (Val("")
            ' is 0). Task 7 with job 40 and subtask 9 led by job 40 gives Task 7 > Job 40 > Task
            ' 9. The leader links must not form a cycle, since each match recurses.
            For Each Child In Works.Where(Function(W) (W.Type = "JOB" AndAlso Work.Type = "TASK" AndAlso CStr(W.Value("Task")) = WorkID) OrElse
                                                    (W.Type = "TASK" AndAlso CStr(W.Value("LeaderJob")) = WorkID) OrElse
                                                    (W.Type = "TASK" AndAlso CStr(W.Value("LeaderTask")) = WorkID AndAlso Val(W.Value("LeaderJob")) = 0))
                AddWorks(Doc, Node, Works, Child)
            Next
        End Sub

        ''' <summary>Attaches the object to the work.</summary>
        Public Sub Attach(Link As Link)
            ' The object must resolve in the context before anything changes; otherwise a
            ' NotFoundException names the link ID.
            If Link.GetObject(OwnerContext) Is Nothing Then Throw New Exceptions.NotFoundException("Object not found: " & Link.ID)
            SyncLock OwnerContext.Store
                ' The duplicate check and the add run under one store lock, so attaching the same
                ' ID twice keeps one entry. Unlike DetachAll, nothing is saved here.
                If Not FData.Attachments.Any(Function(A) A.ID = Link.ID) Then FData.Attachments.Add(Link.ToData())
            End SyncLock
        End Sub

        ''' <summary>Detaches the objects and counts them; the error names those that were not attached.</summary>
        Public Function DetachAll(Links As List(Of Link), ByRef ErrorMessage As String) As Integer
            Dim Missing As New List(Of String)
            SyncLock OwnerContext.Store
                For Each Item In Links
                    ' Removes every attachment with the link's ID. A link with no match is
                    ' recorded as missing, and a second link with the same ID counts as missing
                    ' because the first already removed it.
                    If FData.Attachments.RemoveAll(Function(A) A.ID = Item.ID) = 0 Then Missing.Add(CStr(Item.ID))
                Next
            End SyncLock
            ' With three links of which ID 15 was not attached, the message is "Not attached: 15"
            ' and the result is 2. A full success leaves "".
            ErrorMessage = If(Missing.Any(), "Not attached: " & String.Join(", ", Missing), "")
            ' Save runs even when no attachment was removed.
            Save()
            Return Links.Count - Missing.Count
        End Function

        Friend ReadOnly Property Attachments As IEnumerable(Of Link)
            Get
                ' The list is built on each read, so a list already returned does not change with
                ' later Attach or DetachAll calls.
                Return FData.Attachments.Select(Function(A) New Link(A.ID, TypeOfCode(A.Type), A.Reference)).ToList()
            End Get
        End Property
    End Class

    Public Class Job
        Inherits CustomWork

        Public Enum JobKind
            Regular = 0
            Cognitive = 1
            Information = 2
            Notification = 3
        End Enum

        Friend Sub New(Data As ObjectData, Context As Context)
            MyBase.New(Data, Context)
        End Sub

        Public Overrides ReadOnly Property Type As ObjectType
            Get
                Return ObjectType.Job
            End Get
        End Property

        Friend Overrides ReadOnly Property Factory As BaseDataObjectFactory
            Get
                Return OwnerContext.Jobs
            End Get
        End Property

        Public Overrides ReadOnly Property SubType As Integer
            Get
                ' The numeric value of Kind, for example 3 for Notification.
                Return Kind
            End Get
        End Property

        Public ReadOnly Property Kind As JobKind
            Get
                Return CType(SBRSE.Data.JobKindConv.FromString(FData.Value("Kind")), JobKind)
            End Get
        End Property

        Public ReadOnly Property JobState As WorkState
            Get
                Return State
            End Get
        End Property

        Public ReadOnly Property TaskID As Integer
            Get
                Return Number("Task")
            End Get
        End Property

        Public ReadOnly Property WorkflowBlockID As Integer
            Get
                Return Number("WorkflowBlock")
            End Get
        End Property

        Public ReadOnly Property Performer As User
            Get
                Return OwnerContext.Users.GetUserByID(FData.Value("Performer"))
            End Get
        End Property

        Public ReadOnly Property IsRead As Boolean
            Get
                Return Text("Readed") = "Y"
            End Get
        End Property

        Public ReadOnly Property HasUserPerformerRights As Boolean
            Get
                Dim P = Performer
                ' False when the performer cannot be resolved. Otherwise the user IDs are
                ' compared.
                Return P IsNot Nothing AndAlso P.ID = OwnerContext.CurrentUser.ID
            End Get
        End Property

        Public ReadOnly Property HasActiveSubtasks As Boolean
            Get
                SyncLock OwnerContext.Store
                    ' Scans the whole store, not just the family, for tasks whose LeaderJob equals
                    ' this job's ID as text. Running is the shared value 1, so InProcess and
                    ' Active tasks count too.
                    Return OwnerContext.Store.Objects.Any(Function(O) O.Type = "TASK" AndAlso CStr(O.Value("LeaderJob")) = CStr(ID) AndAlso
                                                              SBRSE.Data.WorkStateConv.FromString(O.Value("State")) = WorkState.Running)
                End SyncLock
            End Get
        End Property

        Public Overrides ReadOnly Property StandardRoute As StandardRoute
            Get
                ' A job takes its task's route. When GetTaskByID returns Nothing, as for TaskID 0,
                ' the result is Nothing.
                Dim Task = OwnerContext.Tasks.GetTaskByID(TaskID)
                Return If(Task Is Nothing, Nothing, Task.StandardRoute)
            End Get
        End Property
    End Class

    Public Class Task
        Inherits CustomWork

        Friend Sub New(Data As ObjectData, Context As Context)
            MyBase.New(Data, Context)
        End Sub

        Public Overrides ReadOnly Property Type As ObjectType
            Get
                Return ObjectType.Task
            End Get
        End Property

        Friend Overrides ReadOnly Property Factory As BaseDataObjectFactory
            Get
                Return OwnerContext.Tasks
            End Get
        End Property

        Public ReadOnly Property HasUserInitiatorRights As Boolean
            Get
                ' Initiator is evaluated twice, and each evaluation scans the users reference.
                Return Initiator IsNot Nothing AndAlso Initiator.ID = OwnerContext.CurrentUser.ID
            End Get
        End Property

        Public ReadOnly Property Observers As IEnumerable(Of User)
            Get
                ' Observer IDs that resolve to no user are dropped, so the list can be shorter
                ' than the stored one.
                Return FData.Observers.Select(Function(U) OwnerContext.Users.GetUserByID(U)).Where(Function(U) U IsNot Nothing).ToList()
            End Get
        End Property

        Public ReadOnly Property RouteSteps As IEnumerable(Of RouteStep)
            Get
                ' Steps keep the stored order. A step whose user cannot be resolved is dropped
                ' rather than kept with no performer.
                Return FData.RouteSteps.Select(Function(U) New RouteStep(OwnerContext.Users.GetUserByID(U))).Where(Function(S) S.Performer IsNot Nothing).ToList()
            End Get
        End Property

        Public Overrides ReadOnly Property StandardRoute As StandardRoute
            Get
                Return OwnerContext.Tasks.StandardRoute(FData.Value(SBRSE.Constants.CustomWorkRequisites.REQ_STANDARD_ROUTE))
            End Get
        End Property
    End Class

    ''' <summary>A standard route: a record of the standard routes reference.</summary>
    Public Class StandardRoute
        Inherits DocumentReferenceItem

        Friend Sub New(Data As ObjectData)
            MyBase.New(Data)
        End Sub

        Public ReadOnly Property RouteType As CustomWork.WorkRouteType
            Get
                ' Only an exact, case-sensitive "H" gives Hard; anything else, including a missing
                ' value, gives Soft.
                Return If(CStr(FData.Value("RouteType")) = "H", CustomWork.WorkRouteType.Hard, CustomWork.WorkRouteType.Soft)
            End Get
        End Property
    End Class

    Public Class RouteStep
        Public ReadOnly Property Performer As User

        Friend Sub New(Performer As User)
            Me.Performer = Performer
        End Sub
    End Class

    Public Class JobFactory
        Inherits BaseDataObjectFactory

        Friend Sub New(Context As Context)
            MyBase.New(Context, ObjectType.Job)
        End Sub

        Public Function GetJobByID(ID As Integer) As Job
            ' DirectCast passes Nothing through, but throws InvalidCastException if FindObject
            ' returns an object that is not a Job.
            Return DirectCast(FindObject(ID), Job)
        End Function

        Public Function GetJobByID(ID As Integer, Usage As DataObjectUsage) As Job
            Return GetJobByID(ID)
        End Function

        Public Function GetJobByID(ID As Integer, Requisites As IEnumerable(Of String), Flags As DataObjectQueryFlags) As Job
            Return GetJobByID(ID)
        End Function
    End Class

    Public Class TaskFactory
        Inherits BaseDataObjectFactory

        Friend Sub New(Context As Context)
            MyBase.New(Context, ObjectType.Task)
        End Sub

        Public Function GetTaskByID(ID As Integer) As Task
            ' DirectCast passes Nothing through, but throws InvalidCastException if FindObject
            ' returns an object that is not a Task.
            Return DirectCast(FindObject(ID), Task)
        End Function

        Public Function GetTaskByID(ID As Integer, Usage As DataObjectUsage) As Task
            Return GetTaskByID(ID)
        End Function

        Public Function GetTaskByID(ID As Integer, Requisites As IEnumerable(Of String), Flags As DataObjectQueryFlags) As Task
            Return GetTaskByID(ID)
        End Function

        ''' <summary>The standard route with the ID; Nothing for none.</summary>
        Public Function StandardRoute(ID As Object) As StandardRoute
            Dim Data = Record(SBRSE.Constants.StandardRoutesReference.REFERENCE_NAME, ID)
            ' A missing record gives Nothing, which Task.StandardRoute returns as "free route".
            Return If(Data Is Nothing, Nothing, New StandardRoute(Data))
        End Function
    End Class

    Public Class SearchFactory
        Inherits BaseDataObjectFactory

        Friend Sub New(Context As Context)
            MyBase.New(Context, ObjectType.Folder)
        End Sub
    End Class

    Public Class ScriptFactory
        Inherits BaseDataObjectFactory

        Friend Sub New(Context As Context)
            MyBase.New(Context, ObjectType.Any)
        End Sub
    End Class

    Public Class WizardFactory
        Inherits BaseDataObjectFactory

        Friend Sub New(Context As Context)
            MyBase.New(Context, ObjectType.Wizard)
        End Sub
    End Class

    ''' <summary>A wizard being run and the step it shows.</summary>
    Public Class Wizard
        Public ReadOnly Property ID As Integer
        Public ReadOnly Property Code As String
        Public ReadOnly Property Name As String
        Public Property CurrentStepIndex As Integer

        Public Sub New(ID As Integer, Code As String, Name As String)
            Me.ID = ID
            Me.Code = Code
            Me.Name = Name
        End Sub
    End Class

    Public Class WizardStep
        Public Enum WizardStepType
            Form = 0
            Action = 1
            Finish = 2
        End Enum

        Public ReadOnly Property OwnerWizardObject As Wizard
        Public ReadOnly Property Title As String
        Public ReadOnly Property StepType As WizardStepType
        Public ReadOnly Property Description As String

        Public Sub New(Owner As Wizard, Title As String, StepType As WizardStepType, Description As String)
            OwnerWizardObject = Owner
            Me.Title = Title
            Me.StepType = StepType
            Me.Description = Description
        End Sub
    End Class

    ''' <summary>A dialog shown to the user, one instance of the dialog named Name.</summary>
    Public Class Dialog
        Public ReadOnly Property ID As Integer
        Public ReadOnly Property InstanceID As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property Caption As String

        Public Sub New(ID As Integer, Name As String, Caption As String)
            Me.ID = ID
            ' A new GUID is made per construction, so two dialogs with the same ID and Name still
            ' have distinct instances.
            InstanceID = Guid.NewGuid().ToString()
            Me.Name = Name
            Me.Caption = Caption
        End Sub
    End Class

    ''' <summary>A parameter a report asks the user for.</summary>
    Public Class ReportAskableParam
        Public ReadOnly Property Name As String
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Type As RequisiteDescription.RequisiteType
        Public ReadOnly Property DefaultValue As String

        Public Sub New(Name As String, Caption As String, Type As RequisiteDescription.RequisiteType, DefaultValue As String)
            Me.Name = Name
            ' Caption falls back to Name when Nothing, and DefaultValue becomes "" when Nothing.
            Me.Caption = If(Caption, Name)
            Me.Type = Type
            Me.DefaultValue = If(DefaultValue, "")
        End Sub
    End Class

    ''' <summary>The reports: the parameters they ask for, from their description or from a dialog.</summary>
    Public Class ReportFactory
        ''' <summary>The web module's source of a report's parameters, set by the report settings.</summary>
        Public Shared GetReportParams As Func(Of Context, String, List(Of ReportAskableParam))

        Private ReadOnly FContext As Context

        Friend Sub New(Context As Context)
            FContext = Context
        End Sub

        ''' <summary>The Param elements of a report's description: name, caption, type and default.</summary>
        Public Function ParseReportParams(Report As XElement) As List(Of ReportAskableParam)
            ' Only direct children whose local name is "Param", in any case, count, and namespaces
            ' are ignored. A missing attribute reads as Nothing, so a bare Param gets its name as
            ' caption, "" as default and String as type.
            Return Report.Elements().Where(Function(E) String.Equals(E.Name.LocalName, "Param", StringComparison.OrdinalIgnoreCase)).
                Select(Function(E) New ReportAskableParam(E.@name, E.@caption, ParamType(E.@type), E.@default)).ToList()
        End Function

        ''' <summary>The requisites the dialog asks for; none for a dialog the server does not know.</summary>
        Public Function GetParamsFromDialog(DialogName As String) As List(Of ReportAskableParam)
            Dim Requisites As List(Of RequisiteData) = Nothing
            ' A Nothing name or a dialog absent from the store gives an empty list, never Nothing.
            ' Dialog parameters always get "" as default.
            If DialogName Is Nothing OrElse Not FContext.Store.Dialogs.TryGetValue(DialogName, Requisites) Then Return New List(Of ReportAskableParam)
            Return Requisites.Select(Function(R) New ReportAskableParam(R.Name, R.Caption, New RequisiteDescription(R).Type, "")).ToList()
        End Function

        Private Shared Function ParamType(Name As String) As RequisiteDescription.RequisiteType
            Dim Result As RequisiteDescription.RequisiteType
            ' Enum names are matched ignoring case. A missing or unknown name gives String, while
            ' numeric text such as "2" parses to the value 2.
            If Name Is Nothing OrElse Not [Enum].TryParse(Name, True, Result) Then Return RequisiteDescription.RequisiteType.String
            Return Result
        End Function
    End Class

End Namespace
