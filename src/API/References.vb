Imports System.Collections.Concurrent
Imports SBRSE.Server

Namespace API

    ''' <summary>A reference: a named list of records with described requisites and views.</summary>
    Public Class Reference
        Inherits BaseDataObjectFactory

        ''' <summary>
        ''' The stored reference definition, holding its records, requisite descriptions, views and
        ''' user lists. Every property reads it live.
        ''' </summary>
        Friend ReadOnly FData As ReferenceData

        Friend Sub New(Data As ReferenceData, Context As Context)
            ' Objects made by this factory are typed as reference records.
            MyBase.New(Context, ObjectType.ReferenceRecord)
            FData = Data
        End Sub

        Public ReadOnly Property ID As Integer
            Get
                Return FData.ID
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return FData.Name
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                ' The two-operand If returns Name only when Caption is Nothing; an empty caption
                ' is returned as it is.
                Return If(FData.Caption, FData.Name)
            End Get
        End Property

        ''' <summary>The caption of one record of the reference.</summary>
        Public ReadOnly Property CaptionEd As String
            Get
                ' Falls back through Caption, so when neither caption is set the reference name is
                ' used.
                Return If(FData.CaptionEd, Caption)
            End Get
        End Property

        Public ReadOnly Property IsShared As Boolean
            Get
                Return FData.IsShared
            End Get
        End Property

        ''' <summary>
        ''' "*" lists every user. Otherwise the current login is matched without regard to case,
        ''' while "*" itself must match exactly.
        ''' </summary>
        Private Function Listed(Users As List(Of String)) As Boolean
            Return Users.Contains("*") OrElse Users.Contains(FactoryContext.CurrentUser.Login, StringComparer.OrdinalIgnoreCase)
        End Function

        Public ReadOnly Property CanView As Boolean
            Get
                ' A user listed in Restricted cannot view the reference. For example, Restricted =
                ' {"*"} hides it from everyone.
                Return Not Listed(FData.Restricted)
            End Get
        End Property

        Public ReadOnly Property CanChange As Boolean
            Get
                ' Viewing is checked first, so a restricted user never gets change rights, even
                ' when absent from ReadOnlyFor.
                Return CanView AndAlso Not Listed(FData.ReadOnlyFor)
            End Get
        End Property

        Friend Overrides ReadOnly Property Descriptions As IEnumerable(Of RequisiteData)
            Get
                Return FData.Requisites
            End Get
        End Property

        Public ReadOnly Property MainView As View
            Get
                ' The first stored view counts as the main one. With no stored views, a view named
                ' "Main" is built from otherwise empty data, and each read makes a new View.
                Return New View(If(FData.Views.FirstOrDefault(), New ViewData With {.Name = "Main"}))
            End Get
        End Property

        Public Function RequisiteRightMode(Name As String, Section As RequisiteDescription.RequisiteSectionNumber) As Requisite.RequisiteRightMode
            Dim Description = RequisitesDescriptions(Name, Section)
            Dim Result As Requisite.RequisiteRightMode
            ' A missing description, or Rights text that names no member (case ignored), gives
            ' Full rights instead of an error. Enum.TryParse also accepts numeric text.
            If Description Is Nothing OrElse Not [Enum].TryParse(Description.FData.Rights, True, Result) Then Return Requisite.RequisiteRightMode.Full
            Return Result
        End Function

        Public Function GetRecordByID(ID As Integer) As ReferenceRecord
            ' Searches the stored records in order and takes the first with the ID. Each call
            ' wraps a new ReferenceRecord around it.
            Dim Data = FData.Records.FirstOrDefault(Function(R) R.ID = ID)
            Return If(Data Is Nothing, Nothing, New ReferenceRecord(Data, FactoryContext, Me))
        End Function

        Public Function GetRecordByID(ID As Integer, Requisites As IEnumerable(Of String), Flags As DataObjectQueryFlags) As ReferenceRecord
            Return GetRecordByID(ID)
        End Function

        ''' <summary>
        ''' The records the expression selects whose filter requisites hold the filter value,
        ''' sorted by the sort requisite, from Skip on, at most Take of them (-1 for all).
        ''' </summary>
        Public Function FilterWithAdditionalRequisites(Expression As String, Requisites As IEnumerable(Of String), SortRequisite As String,
                                                       Direction As SortDirection, Skip As Integer, Take As Integer,
                                                       Optional Period As Object = Nothing, Optional FilterValue As String = "",
                                                       Optional FilterRequisites As IEnumerable(Of String) = Nothing,
                                                       Optional UseAdditionalRequisites As Boolean = False) As List(Of ReferenceRecord)
            ' The expression sees a requisite missing from a record as empty text. The query is
            ' deferred and runs only at the final ToList.
            Dim Found = FData.Records.Where(Function(R) FilterExpression.Matches(Expression, Function(N) CStr(If(R.Value(N), ""))))
            If Not String.IsNullOrEmpty(FilterValue) AndAlso FilterRequisites IsNot Nothing Then
                ' A record stays when any filter requisite contains the filter value as a
                ' substring, case ignored. An empty filter value, or no filter requisites, skips
                ' this step.
                Found = Found.Where(Function(R) FilterRequisites.Any(
                    Function(N) CStr(If(R.Value(N), "")).IndexOf(FilterValue, StringComparison.OrdinalIgnoreCase) >= 0))
            End If
            If Not String.IsNullOrEmpty(SortRequisite) Then
                ' Sort keys are raw requisite values ordered by ValueComparer. OrderBy is stable,
                ' so records with equal keys keep their stored order.
                Dim Key = Function(R As ObjectData) R.Value(SortRequisite)
                Found = If(Direction = SortDirection.Ascending, Found.OrderBy(Key, ValueComparer.Instance), Found.OrderByDescending(Key, ValueComparer.Instance))
            End If
            ' A negative Skip counts as zero.
            Found = Found.Skip(Math.Max(Skip, 0))
            ' Any negative Take returns everything after Skip, not only -1. For example, 5 matches
            ' with Skip 1 and Take 2 give the second and third.
            If Take >= 0 Then Found = Found.Take(Take)
            ' One case-insensitive set is shared by every returned record. It is Nothing when no
            ' requisite names were passed.
            Dim Listed = If(Requisites Is Nothing, Nothing, New HashSet(Of String)(Requisites, StringComparer.OrdinalIgnoreCase))
            ' The whole chain runs here, once, so which records are in the returned list is fixed
            ' at this point.
            Return Found.Select(Function(R) New ReferenceRecord(R, FactoryContext, Me) With {.FListed = Listed}).ToList()
        End Function

        Public Function GetAllRecords(Requisites As String(), Expression As String, Direction As SortDirection, Skip As Integer, Take As Integer,
                                      Period As Object, FilterValue As String, FilterRequisites As IEnumerable(Of String)) As IEnumerable(Of ReferenceRecord)
            ' Always sorts by the name requisite.
            Return FilterWithAdditionalRequisites(Expression, Requisites, SBRSE.Constants.ReferenceRequisites.REQ_NAME, Direction, Skip, Take,
                                                  Period, FilterValue, FilterRequisites)
        End Function

        ''' <summary>
        ''' The requisites the reference shows in a record's tooltip. A reference requisite
        ''' comes with a hidden companion holding the ID of the record it points to.
        ''' </summary>
        Public Function GetAdditionalRequisitesForTooltip(RecordID As Integer) As List(Of TooltipRequisite)
            Dim Result As New List(Of TooltipRequisite)
            Dim Record = GetRecordByID(RecordID)
            ' An unknown record ID gives an empty list, not Nothing.
            If Record Is Nothing Then Return Result
            ' Entries follow the order of the requisite descriptions and take only those flagged
            ' for tooltips.
            For Each Desc In FData.Requisites.Where(Function(R) R.Tooltip)
                Dim Req = Record.Requisites(Desc.Name)
                Dim Props As New TooltipSettingsWrapper With {.Caption = If(Desc.Caption, Desc.Name), .RequisiteName = Desc.Name,
                    .IsImage = Req.Type = RequisiteDescription.RequisiteType.Image,
                    .IsHyperLink = Req.Type = RequisiteDescription.RequisiteType.Reference,
                    .ReferenceNameAsAlias = Desc.ReferenceName, .RealReferenceName = Desc.ReferenceName}
                Result.Add(New TooltipRequisite(Props, Req))
                If Props.IsHyperLink Then
                    ' The companion entry shares the requisite but sets only the InfoID and the
                    ' requisite name. Its InfoID joins the ID requisite constant, the requisite
                    ' name and the reference name; for requisite "Client" of reference "Clients"
                    ' that is the constant followed by "ClientClients".
                    Result.Add(New TooltipRequisite(New TooltipSettingsWrapper With {
                        .InfoID = SBRSE.Constants.MainSectionRequisites.REQ_ID & Desc.Name & Desc.ReferenceName, .RequisiteName = Desc.Name}, Req))
                End If
            Next
            Return Result
        End Function
    End Class

    ''' <summary>Orders requisite values: numbers and dates by value, the rest as text.</summary>
    Friend Class ValueComparer
        Implements IComparer(Of Object)

        ''' <summary>
        ''' Holds no state, so one shared instance serves every sort.
        ''' </summary>
        Friend Shared ReadOnly Instance As New ValueComparer

        Public Function Compare(X As Object, Y As Object) As Integer Implements IComparer(Of Object).Compare
            ' Nothing sorts before any value and equals only Nothing.
            If X Is Nothing OrElse Y Is Nothing Then Return If(X Is Nothing, If(Y Is Nothing, 0, -1), 1)
            ' Two dates compare by time. A date against anything else falls through to the number
            ' and text rules through CStr.
            If TypeOf X Is Date AndAlso TypeOf Y Is Date Then Return CDate(X).CompareTo(CDate(Y))
            Dim A, B As Double
            ' Both sides must parse as numbers under the current culture. For example, "9" and
            ' "10" give 9 < 10, whereas as text "10" would come first.
            If Double.TryParse(CStr(X), A) AndAlso Double.TryParse(CStr(Y), B) Then Return A.CompareTo(B)
            ' Mixed cases, such as "12" against "abc", compare as text with case ignored.
            Return String.Compare(CStr(X), CStr(Y), StringComparison.CurrentCultureIgnoreCase)
        End Function
    End Class

    ''' <summary>A record of a reference.</summary>
    Public Class ReferenceRecord
        Inherits BaseDataObject

        ''' <summary>
        ''' The reference the record came from, returned both as its factory and as its parent.
        ''' </summary>
        Private ReadOnly FReference As Reference

        Friend Sub New(Data As ObjectData, Context As Context, Reference As Reference)
            MyBase.New(Data, Context)
            FReference = Reference
        End Sub

        Public Overrides ReadOnly Property Type As ObjectType
            Get
                Return ObjectType.ReferenceRecord
            End Get
        End Property

        Friend Overrides ReadOnly Property Factory As BaseDataObjectFactory
            Get
                Return FReference
            End Get
        End Property

        Public ReadOnly Property ParentReference As Reference
            Get
                Return FReference
            End Get
        End Property

        ''' <summary>Binds the object to the record; False when it is bound already.</summary>
        Public Function Bind(Obj As BaseDataObject) As Boolean
            ' Locks the shared store, so this record's bindings change under the same lock as
            ' other store updates.
            SyncLock OwnerContext.Store
                ' An object whose ID is already bound counts as bound whatever its type, and a
                ' Nothing object is refused.
                If Obj Is Nothing OrElse FData.Bound.Any(Function(B) B.ID = Obj.ID) Then Return False
                FData.Bound.Add(New Link(Obj).ToData())
            End SyncLock
            ' Called after the lock is released, and only when the binding list changed.
            Touch()
            Return True
        End Function

        Public Function UnBind(Obj As BaseDataObject) As Boolean
            Dim Removed As Integer
            SyncLock OwnerContext.Store
                ' Removes every binding with the object's ID, so duplicate entries go too.
                Removed = If(Obj Is Nothing, 0, FData.Bound.RemoveAll(Function(B) B.ID = Obj.ID))
            End SyncLock
            ' Touch runs only when something was removed, and the result tells whether the record
            ' changed.
            If Removed > 0 Then Touch()
            Return Removed > 0
        End Function

        ''' <summary>The objects bound to the record (the filter is unused).</summary>
        Public Function BoundObjects(Filter As Object) As IEnumerable(Of BaseDataObject)
            ' Each stored binding is resolved afresh through a Link. Bindings whose object no
            ' longer resolves are dropped, and ToList fixes the result at call time.
            Return FData.Bound.Select(Function(B) New Link(B.ID, TypeOfCode(B.Type), B.Reference).GetObject(OwnerContext)).
                Where(Function(O) O IsNot Nothing).ToList()
        End Function
    End Class

    ''' <summary>The references the user works with, and his per-reference settings.</summary>
    Public Class References
        Private ReadOnly FContext As Context
        ''' <summary>
        ''' Per-user flags kept in memory by reference name, case ignored. ConcurrentDictionary lets
        ''' several threads set them.
        ''' </summary>
        Private ReadOnly FExecuteEvents As New ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly FUseGlobalLock As New ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly FAdditionalSettings As New ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(Context As Context)
            FContext = Context
        End Sub

        ''' <summary>
        ''' Item and Reference both build a new Reference over the stored data on each read, so two
        ''' reads give separate wrappers. An unknown name gives Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(Name As String) As Reference
            Get
                Return GetReferenceByName(Name)
            End Get
        End Property

        Public ReadOnly Property Reference(Name As String) As Reference
            Get
                Return GetReferenceByName(Name)
            End Get
        End Property

        Public Function GetReferenceByName(Name As String) As Reference
            Dim Data = FContext.Store.FindReference(Name)
            Return If(Data Is Nothing, Nothing, New Reference(Data, FContext))
        End Function

        Public Function GetReferenceByID(ID As Object) As Reference
            ' CInt converts the ID first. A value CInt cannot convert raises InvalidCastException
            ' before the store is searched.
            Dim Data = FContext.Store.FindReference(CInt(ID))
            Return If(Data Is Nothing, Nothing, New Reference(Data, FContext))
        End Function

        Public Function IsReferenceExist(Name As String) As Boolean
            Return FContext.Store.FindReference(Name) IsNot Nothing
        End Function

        ''' <summary>The names of the references the user may not view.</summary>
        Public ReadOnly Property RestrictedReferences As List(Of String)
            Get
                ' Recomputed on each read for the current user by checking CanView on every stored
                ' reference.
                Return FContext.Store.References.Select(Function(R) New Reference(R, FContext)).
                    Where(Function(R) Not R.CanView).Select(Function(R) R.Name).ToList()
            End Get
        End Property

        Private Shared Function Flag(Values As ConcurrentDictionary(Of String, Boolean), Name As String) As Boolean
            Dim Result As Boolean
            ' A name that was never set reads False.
            Return Values.TryGetValue(Name, Result) AndAlso Result
        End Function

        ''' <summary>Whether the reference's events run for this user.</summary>
        Public Property ExecuteEvents(Name As String) As Boolean
            Get
                Return Flag(FExecuteEvents, Name)
            End Get
            Set(value As Boolean)
                ' The setter adds the flag or overwrites it.
                FExecuteEvents(Name) = value
            End Set
        End Property

        Public Property IsUseGlobalLock(Name As String) As Boolean
            Get
                Return Flag(FUseGlobalLock, Name)
            End Get
            Set(value As Boolean)
                FUseGlobalLock(Name) = value
            End Set
        End Property

        Public Property IsAdditionalSettingsEnabled(Name As String) As Boolean
            Get
                Return Flag(FAdditionalSettings, Name)
            End Get
            Set(value As Boolean)
                FAdditionalSettings(Name) = value
            End Set
        End Property
    End Class

    ''' <summary>A view of a reference, with the grid that shows its records.</summary>
    Public Class View
        Public ReadOnly Property Name As String
        Public ReadOnly Property Grid As Grid

        Friend Sub New(Data As ViewData)
            ' Name and grid are both taken from the same view data, once, when the view is built.
            Name = Data.Name
            Grid = New Grid(Data)
        End Sub
    End Class

    Public Class Grid

        ''' <summary>The colours of a record's row.</summary>
        <Serializable()>
        Public Class GridRowStyle
            Public Color As String
            Public BackColor As String
            Public Bold As Boolean
        End Class

        ''' <summary>The style rules of the grid: a record whose requisite has the value gets the rule's style.</summary>
        Public Class GridAppearance
            Private ReadOnly FRules As List(Of StyleRuleData)

            Friend Sub New(Rules As List(Of StyleRuleData))
                FRules = Rules
            End Sub

            Public ReadOnly Property StyleRulesAffectingRequisites As IEnumerable(Of String)
                Get
                    ' Lists each requisite name any rule looks at once, regardless of case,
                    ' keeping the first spelling, so a caller can load just these.
                    Return FRules.Select(Function(R) R.Requisite).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                End Get
            End Property

            ''' <summary>The style of the first rule the record meets; Nothing when it meets none.</summary>
            Public Function GetRecordStyle(Record As ReferenceRecord) As GridRowStyle
                If Record Is Nothing Then Return Nothing
                ' Rules are checked in list order and the first match wins, case ignored. A
                ' missing requisite reads as empty text, so a rule with an empty value styles
                ' records that lack it.
                Dim Rule = FRules.FirstOrDefault(Function(R) String.Equals(CStr(If(Record.FData.Value(R.Requisite), "")), R.Value, StringComparison.OrdinalIgnoreCase))
                ' Each call returns a new style object copied from the matching rule.
                Return If(Rule Is Nothing, Nothing, New GridRowStyle With {.Color = Rule.Color, .BackColor = Rule.BackColor, .Bold = Rule.Bold})
            End Function
        End Class

        Public ReadOnly Property Appearance As GridAppearance

        Friend Sub New(Data As ViewData)
            Appearance = New GridAppearance(Data.StyleRules)
        End Sub
    End Class

    ''' <summary>How a requisite shows in a record's tooltip.</summary>
    Public Class TooltipSettingsWrapper
        ''' <summary>
        ''' String properties start empty rather than Nothing, so the companion entry built for a
        ''' tooltip has an empty caption and empty reference names.
        ''' </summary>
        Public Property InfoID As String = ""
        Public Property IsImage As Boolean
        Public Property Caption As String = ""
        Public Property IsHyperLink As Boolean
        Public Property RequisiteName As String = ""
        Public Property ReferenceNameAsAlias As String = ""
        Public Property RealReferenceName As String = ""
        Public Property IgnoreIfDuplicate As Boolean
    End Class

    Public Class TooltipRequisite
        Public ReadOnly Property Properties As TooltipSettingsWrapper
        Public ReadOnly Property Requisite As Requisite

        ''' <summary>
        ''' Keeps the settings and requisite as given; both are read-only afterwards.
        ''' </summary>
        Friend Sub New(Properties As TooltipSettingsWrapper, Requisite As Requisite)
            Me.Properties = Properties
            Me.Requisite = Requisite
        End Sub
    End Class

End Namespace
