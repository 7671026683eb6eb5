Imports SBRSE.Server
Imports TelreLor.Foundation.Collections

Namespace API

    ''' <summary>A folder: a list of links to objects, or, for a search folder, the objects its criteria find.</summary>
    Public Class Folder
        Inherits BaseDataObject

        ''' <summary>What a folder holds. Callers spell some kinds several ways; one kind, one value.</summary>
        Public Enum FolderContentType
            ''' <summary>
            ''' All, Mixed and AllComponents share 0. ContentCode turns 0, and also CurrentCategory
            ''' and UniversalFolder, into "", which means no filter by kind.
            ''' </summary>
            All = 0
            Mixed = 0
            AllComponents = 0
            Folders = 1
            EDocuments = 2
            Documents = 2
            DocComponent = 2
            Tasks = 3
            TaskComponent = 3
            Jobs = 4
            JobComponent = 4
            References = 5
            Components = 6
            CurrentCategory = 7
            UniversalFolder = 8
            TemplateComponent = 9
        End Enum

        ''' <summary>
        ''' These values come from the folder-type requisite through FolderTypeConv. RootFolder
        ''' matches on the same conversion.
        ''' </summary>
        Public Enum SpecFolderType
            None = 0
            Inbox = 1
            Outbox = 2
            Components = 3
        End Enum

        Friend Sub New(Data As ObjectData, Context As Context)
            MyBase.New(Data, Context)
        End Sub

        Public Overrides ReadOnly Property Type As ObjectType
            Get
                Return ObjectType.Folder
            End Get
        End Property

        ''' <summary>
        ''' The context's shared folder factory is returned. ComponentToken, by contrast, builds a
        ''' new factory on each access.
        ''' </summary>
        Friend Overrides ReadOnly Property Factory As BaseDataObjectFactory
            Get
                Return OwnerContext.Folders
            End Get
        End Property

        ''' <summary>
        ''' The content type is reported as its number. For example, a Documents folder gives
        ''' SubType 2.
        ''' </summary>
        Public Overrides ReadOnly Property SubType As Integer
            Get
                Return ContentType
            End Get
        End Property

        Public ReadOnly Property ContentType As FolderContentType
            Get
                ' The CType cast does not check that the converted number is a defined
                ' FolderContentType.
                Return CType(SBRSE.Data.ContentKindConv.FromString(FData.Value(SBRSE.Constants.FolderRequisites.REQ_KIND)), FolderContentType)
            End Get
        End Property

        Public ReadOnly Property FolderType As SpecFolderType
            Get
                Return CType(SBRSE.Data.FolderTypeConv.FromString(FData.Value(SBRSE.Constants.FolderRequisites.REQ_FOLDER_TYPE)), SpecFolderType)
            End Get
        End Property

        Public ReadOnly Property IsSearch As Boolean
            Get
                ' Only the exact text "Y" marks a search folder, so "y" or "Yes" read as False.
                Return Text("Search") = "Y"
            End Get
        End Property

        Public ReadOnly Property HasSubFolders As Boolean
            Get
                ' For a search folder, the search keeps only objects of the folder's own
                ' ContentType. A search folder whose ContentType is EDocuments therefore finds no
                ' FOL objects and reports no subfolders.
                Return Children(FolderContentType.Folders).Any()
            End Get
        End Property

        Public ReadOnly Property ShowCoverOnly As Boolean
            Get
                Return Text(SBRSE.Constants.FolderRequisites.REQ_SHOW_COVER_ONLY) = "Y"
            End Get
        End Property

        Public ReadOnly Property ManagedFolderID As Integer
            Get
                Dim Result As Integer
                ' Empty or non-numeric text fails TryParse and gives 0, so IsManagedFolder is
                ' False. A negative number also gives False.
                Return If(Integer.TryParse(Text(SBRSE.Constants.FolderRequisites.REQ_MANAGED_FOLDER_ID), Result), Result, 0)
            End Get
        End Property

        Public ReadOnly Property IsManagedFolder As Boolean
            Get
                Return ManagedFolderID > 0
            End Get
        End Property

        ''' <summary>
        ''' The objects the folder holds, of the content type. A search folder finds the objects
        ''' of its own content type whose name holds its SearchText.
        ''' </summary>
        Friend Function Children(Optional Kind As FolderContentType = FolderContentType.All) As List(Of BaseDataObject)
            ' The store is locked while it is read, and ToList runs inside the lock. The later
            ' kind filter and object creation then work on a snapshot, not on a lazy query that
            ' would read the store after the lock is released.
            Dim Store = OwnerContext.Store
            Dim Found As IEnumerable(Of ObjectData)
            SyncLock Store
                If IsSearch Then
                    ' The search kind comes from the folder's own ContentType, and Kind is applied
                    ' only afterwards. For example, a Tasks search folder asked for Folders finds
                    ' TASK objects and then keeps none of them.
                    Dim SearchType = ContentCode(ContentType)
                    Dim SearchText = Text("SearchText")
                    ' Name is used unless it is Nothing, in which case Subject is used. The match
                    ' is a case-insensitive substring, so an empty SearchText matches every object
                    ' of the type, because IndexOf("") returns 0.
                    Found = Store.Objects.Where(Function(O) (SearchType = "" OrElse O.Type = SearchType) AndAlso
                                                    CStr(If(O.Value("Name"), O.Value("Subject"))).IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
                Else
                    ' Each link is resolved by ID in link order. A link whose object FindAny
                    ' cannot find is dropped without notice.
                    Found = FData.Children.Select(Function(L) Store.FindAny(L.ID)).Where(Function(O) O IsNot Nothing).ToList()
                End If
            End SyncLock
            ' Code "" keeps every kind. Objects that BaseDataObject.Create returns as Nothing are
            ' left out, so the count can be lower than the number of links.
            Dim Code = ContentCode(Kind)
            Return Found.Where(Function(O) Code = "" OrElse O.Type = Code).
                Select(Function(O) BaseDataObject.Create(O, OwnerContext)).Where(Function(O) O IsNot Nothing).ToList()
        End Function

        ''' <summary>The kind code of the objects of a content type; "" for all kinds.</summary>
        Private Shared Function ContentCode(Kind As FolderContentType) As String
            ' TemplateComponent maps to the same "EDOC" code as EDocuments, so templates filter as
            ' documents. Any value not listed here gives "".
            Select Case Kind
                Case FolderContentType.Folders : Return "FOL"
                Case FolderContentType.EDocuments, FolderContentType.TemplateComponent : Return "EDOC"
                Case FolderContentType.Tasks : Return "TASK"
                Case FolderContentType.Jobs : Return "JOB"
                Case FolderContentType.References : Return "REF"
                Case FolderContentType.Components : Return "COMP"
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>The folder's objects, sorted, as data objects.</summary>
        Public Function Contents(Optional ContentType As FolderContentType = FolderContentType.Folders,
                                 Optional Requisites As IEnumerable(Of String) = Nothing,
                                 Optional Filter As ObjectsFilter = Nothing,
                                 Optional Sort As SortCriteria = SortCriteria.Name,
                                 Optional Expression As String = "",
                                 Optional Direction As SortDirection = SortDirection.Ascending,
                                 Optional Recursive As Boolean = False,
                                 Optional IncludeDeleted As Boolean = False) As IEnumerable(Of BaseDataObject)
            ' The steps run in order: kind, then Filter, then Expression, then sort. With no
            ' arguments, ContentType defaults to Folders, so only subfolders come back.
            Dim Result As IEnumerable(Of BaseDataObject) = Children(ContentType)
            If Filter IsNot Nothing Then Result = Result.Where(Function(O) Filter.Matches(O))
            If Not String.IsNullOrEmpty(Expression) Then Result = Result.Where(Function(O) FilterExpression.Matches(Expression, O))
            ' The key is typed Object, so OrderBy compares the boxed Name, Modified or Created
            ' values with the default comparer. Any other Sort value falls back to Name.
            Dim Key As Func(Of BaseDataObject, Object)
            Select Case Sort
                Case SortCriteria.Modified : Key = Function(O) O.Modified
                Case SortCriteria.Created : Key = Function(O) O.Created
                Case Else : Key = Function(O) O.Name
            End Select
            ' Any Direction other than Ascending, which is the same as Asc, sorts descending.
            ' ToList gives the caller a finished list.
            Return If(Direction = SortDirection.Ascending, Result.OrderBy(Key), Result.OrderByDescending(Key)).ToList()
        End Function

        ''' <summary>
        ''' The folder's objects as models: each object's row (a DataRow whose columns the
        ''' SBRSE.Constants name) goes to GetModel; what it returns as Nothing is left out.
        ''' </summary>
        Public Function Contents(ContentType As FolderContentType, Requisites As IEnumerable(Of String), Recursive As Boolean,
                                 GetModel As Func(Of DataRow, ObjectType, Object)) As IEnumerable(Of IDataObjectModel)
            ' Children supplies the objects of the content type, and ContentRows.Models turns them
            ' into models through GetModel.
            Return ContentRows.Models(Children(ContentType), Requisites, GetModel)
        End Function

        ''' <summary>What the folder holds now: the kind, ID and modification time of each object.</summary>
        Public ReadOnly Property ContentSlice As Object
            Get
                ' The slice always covers all kinds, because Children() defaults to All. One slice
                ' can therefore be compared later for any ContentType. It is typed Object, and
                ' GetContentChangesSet casts it back.
                Return Children().Select(Function(O) New ContentSliceItem(O.Type, O.ID, O.Modified)).ToList()
            End Get
        End Property

        ''' <summary>
        ''' The objects added, changed and removed between two slices; False when nothing
        ''' changed. New and changed objects come as models, through GetModel.
        ''' </summary>
        Public Function GetContentChangesSet(OldSlice As Object, NewSlice As Object, ContentType As FolderContentType,
                                             Requisites As IEnumerable(Of String), Recursive As Boolean,
                                             GetModel As Func(Of DataRow, ObjectType, Object),
                                             ByRef NewChildren As IEnumerable(Of IDataObjectModel),
                                             ByRef ChangedChildren As IEnumerable(Of IDataObjectModel),
                                             ByRef DeletedChildren As IEnumerable(Of Pair(Of ObjectType, Integer))) As Boolean
            ' A slice that is Nothing, or is not a List(Of ContentSliceItem), counts as empty.
            ' Passing Nothing as OldSlice reports every wanted object as added.
            Dim OldItems = If(TryCast(OldSlice, List(Of ContentSliceItem)), New List(Of ContentSliceItem))
            Dim NewItems = If(TryCast(NewSlice, List(Of ContentSliceItem)), New List(Of ContentSliceItem))
            Dim Code = ContentCode(ContentType)
            ' Items are matched by comparing BaseDataObject.TypeCode of their ObjectType with the
            ' content code. Code "" accepts every item.
            Dim Wanted = Function(I As ContentSliceItem) Code = "" OrElse BaseDataObject.TypeCode(I.Type) = Code
            ' Items are compared by Type and ID, through SameObject. For example, old
            ' {(Folder,5,t1),(Document,7,t1)} and new {(Folder,5,t2),(Task,9,t1)} with All give
            ' Added 9, Changed 5 and Removed 7. Each Any scans the other list, so the cost grows
            ' with the product of the two slice sizes.
            Dim Added = NewItems.Where(Function(N) Wanted(N) AndAlso Not OldItems.Any(Function(O) O.SameObject(N))).ToList()
            Dim Changed = NewItems.Where(Function(N) Wanted(N) AndAlso OldItems.Any(Function(O) O.SameObject(N) AndAlso O.Modified <> N.Modified)).ToList()
            Dim Removed = OldItems.Where(Function(O) Wanted(O) AndAlso Not NewItems.Any(Function(N) N.SameObject(O))).ToList()
            ' Models are built from the store as it is now, not from the slice. An object that
            ' Create returns as Nothing is left out, so a list can be shorter than its items even
            ' though the method still reports the change.
            Dim ModelsOf = Function(Items As List(Of ContentSliceItem)) ContentRows.Models(
                Items.Select(Function(I) BaseDataObject.Create(OwnerContext.Store.FindAny(I.ID), OwnerContext)).Where(Function(O) O IsNot Nothing),
                Requisites, GetModel)
            NewChildren = ModelsOf(Added)
            ChangedChildren = ModelsOf(Changed)
            ' Removed objects are given only as kind and ID pairs, because they are no longer
            ' looked up in the store.
            DeletedChildren = Removed.Select(Function(I) New Pair(Of ObjectType, Integer)(I.Type, I.ID)).ToList()
            Return Added.Any() OrElse Changed.Any() OrElse Removed.Any()
        End Function

        Public Function ContentQuery(Type As ObjectType) As ContentQueryChain
            Return New ContentQueryChain(Me, Type)
        End Function

        ''' <summary>Adds links to the objects; returns how many were added.</summary>
        Public Function PasteLinks(Links As List(Of Link)) As Integer
            ' A link is skipped if it points to the folder itself, is already present or cannot be
            ' resolved. Because FData.Children grows inside the loop, a repeated ID in Links is
            ' added once. For example, IDs 5, 5 and the folder's own ID add 1.
            Dim Count As Integer = 0
            SyncLock OwnerContext.Store
                For Each Item In Links
                    If Item.ID <> ID AndAlso Not FData.Children.Any(Function(C) C.ID = Item.ID) AndAlso Item.GetObject(OwnerContext) IsNot Nothing Then
                        FData.Children.Add(Item.ToData())
                        Count += 1
                    End If
                Next
            End SyncLock
            ' Touch runs only when something was added, so a paste that adds nothing leaves the
            ' folder unchanged.
            If Count > 0 Then Touch()
            Return Count
        End Function

        ''' <summary>Removes the links to the objects; returns how many were removed.</summary>
        Public Function CutLinks(Links As List(Of Link)) As Integer
            Dim Count As Integer = 0
            SyncLock OwnerContext.Store
                For Each Item In Links
                    ' Links are removed by ID alone. RemoveAll counts every copy it removes, and
                    ' IDs that are not linked add 0.
                    Count += FData.Children.RemoveAll(Function(C) C.ID = Item.ID)
                Next
            End SyncLock
            If Count > 0 Then Touch()
            Return Count
        End Function
    End Class

    ''' <summary>One object of a folder's content slice.</summary>
    <Serializable()>
    Public Class ContentSliceItem
        ''' <summary>
        ''' The class is marked Serializable, and its fields are read-only, so an item keeps the
        ''' values taken when the slice was made.
        ''' </summary>
        Public ReadOnly Type As ObjectType
        Public ReadOnly ID As Integer
        Public ReadOnly Modified As Date

        Public Sub New(Type As ObjectType, ID As Integer, Modified As Date)
            Me.Type = Type
            Me.ID = ID
            Me.Modified = Modified
        End Sub

        ''' <summary>
        ''' Identity ignores Modified, so an object whose modification time changed is still the
        ''' same object and is reported as changed, not as added.
        ''' </summary>
        Friend Function SameObject(Other As ContentSliceItem) As Boolean
            Return Other.Type = Type AndAlso Other.ID = ID
        End Function
    End Class

    Public Class FolderFactory
        Inherits BaseDataObjectFactory

        Friend Sub New(Context As Context)
            MyBase.New(Context, ObjectType.Folder)
        End Sub

        Public Function GetFolderByID(ID As Integer) As Folder
            ' DirectCast lets Nothing pass through. It throws InvalidCastException when FindObject
            ' returns an object that is not a Folder.
            Return DirectCast(FindObject(ID), Folder)
        End Function

        ''' <summary>
        ''' The result is the same as GetFolderByID(ID).
        ''' </summary>
        Public Function GetFolderByID(ID As Integer, Requisites As IEnumerable(Of String), Flags As DataObjectQueryFlags) As Folder
            Return GetFolderByID(ID)
        End Function

        ''' <summary>
        ''' The result is the same as GetFolderByID(ID).
        ''' </summary>
        Public Function GetFolderByID(ID As Integer, Usage As DataObjectUsage) As Folder
            Return GetFolderByID(ID)
        End Function

        ''' <summary>The special folder of the type: the current user's own inbox or outbox, the system's components folder.</summary>
        Public Function RootFolder(Type As Folder.SpecFolderType) As Folder
            ' The author is compared as text with the current user's ID. The Components folder
            ' skips that check, so every user gets the same folder.
            Dim UserID = CStr(FactoryContext.CurrentUser.ID)
            Dim Data As ObjectData
            SyncLock FactoryContext.Store
                ' FirstOrDefault takes the first match in store order. If a user has two inboxes,
                ' only the first is returned.
                Data = FactoryContext.Store.Objects.FirstOrDefault(
                    Function(O) O.Type = "FOL" AndAlso SBRSE.Data.FolderTypeConv.FromString(O.Value(SBRSE.Constants.FolderRequisites.REQ_FOLDER_TYPE)) = Type AndAlso
                                (Type = Folder.SpecFolderType.Components OrElse CStr(O.Value("Author")) = UserID))
            End SyncLock
            ' Nothing is returned when no folder matches. Otherwise a new Folder wraps the found
            ' data on each call.
            Return If(Data Is Nothing, Nothing, New Folder(Data, FactoryContext))
        End Function
    End Class

    ''' <summary>A component of the Components folder: a reference, a report, a wizard...</summary>
    Public Class ComponentToken
        Inherits BaseDataObject

        Friend Sub New(Data As ObjectData, Context As Context)
            MyBase.New(Data, Context)
        End Sub

        Public Overrides ReadOnly Property Type As ObjectType
            Get
                Return ObjectType.ComponentToken
            End Get
        End Property

        Friend Overrides ReadOnly Property Factory As BaseDataObjectFactory
            Get
                ' A new factory of the ComponentToken kind is made on each access.
                Return New BaseDataObjectFactory(OwnerContext, ObjectType.ComponentToken)
            End Get
        End Property

        Public ReadOnly Property ComponentType As ComponentType
            Get
                Dim Result As ComponentType
                ' TryParse ignores case and also accepts numbers, so "report" and "2" both give
                ' Report. A missing or unknown value fails, which leaves Result at 0, Reference.
                [Enum].TryParse(CStr(If(FData.Value(SBRSE.Constants.ComponentTokenRequisites.REQ_COMPONENT_TYPE), "")), True, Result)
                Return Result
            End Get
        End Property

        Public ReadOnly Property Reference As Reference
            Get
                ' The reference is looked up by name on each access.
                Return OwnerContext.References.GetReferenceByName(CStr(FData.Value(SBRSE.Constants.ComponentTokenRequisites.REQ_REFERENCE_NAME)))
            End Get
        End Property

        ''' <summary>The reference's view, given in the extra parameters.</summary>
        Public ReadOnly Property ReferenceView As String
            Get
                Return CStr(If(FData.Value(SBRSE.Constants.ComponentTokenRequisites.REQ_EXTRA_PARAMS), ""))
            End Get
        End Property
    End Class

    ''' <summary>A filter that keeps the objects one of whose requisites holds the value.</summary>
    Public Class ObjectsFilter
        Private ReadOnly FRequisites As List(Of String)

        Public Sub New(RequisiteNames As IEnumerable(Of String))
            ' Names given as Nothing become an empty list. With an empty list, any non-empty
            ' FilterValue matches nothing.
            FRequisites = If(RequisiteNames, Enumerable.Empty(Of String)()).ToList()
        End Sub

        Public Property FilterValue As String = ""

        Friend Function Matches(Obj As BaseDataObject) As Boolean
            ' An empty FilterValue keeps every object. Otherwise an object passes when any listed
            ' requisite holds the value as a case-insensitive substring, and a missing requisite
            ' counts as "".
            Return String.IsNullOrEmpty(FilterValue) OrElse FRequisites.Any(
                Function(R) CStr(If(Obj.FData.Value(R), "")).IndexOf(FilterValue, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function
    End Class

    ''' <summary>A query over the objects of one kind in a folder: Where, Filter, then Select.</summary>
    Public Class ContentQueryChain
        Private ReadOnly FFolder As Folder
        Private ReadOnly FType As ObjectType
        Private FExpression As String
        Private FFilter As ObjectsFilter

        Friend Sub New(Folder As Folder, Type As ObjectType)
            FFolder = Folder
            FType = Type
        End Sub

        Public Function Where(Expression As String, Append As Boolean) As ContentQueryChain
            ' Expressions are joined only when Append is True and both are non-empty. For example,
            ' "X" then Where("Y", True) gives "(X)&(Y)". Otherwise Expression replaces the old
            ' one, so Where("", True) clears it, and only Nothing keeps the previous expression.
            FExpression = If(Append AndAlso Not String.IsNullOrEmpty(FExpression) AndAlso Not String.IsNullOrEmpty(Expression),
                             "(" & FExpression & ")&(" & Expression & ")", If(Expression, FExpression))
            Return Me
        End Function

        Public Function Filter(Value As ObjectsFilter) As ContentQueryChain
            FFilter = Value
            Return Me
        End Function

        Private Function Found() As IEnumerable(Of BaseDataObject)
            ' Children runs again on every call, so each Select reflects the store at that moment,
            ' not when the chain was made. ObjectType.Any also passes when FType is DataObject.
            Return FFolder.Children().Where(Function(O) (FType = ObjectType.Any OrElse O.Type = FType) AndAlso
                                                 (FFilter Is Nothing OrElse FFilter.Matches(O)) AndAlso
                                                 (String.IsNullOrEmpty(FExpression) OrElse FilterExpression.Matches(FExpression, O)))
        End Function

        ''' <summary>The objects found; with SelectAll the filter is not applied.</summary>
        Public Function [Select](RequisiteNames As String(), SelectAll As Boolean, Distinct As Boolean) As IEnumerable(Of BaseDataObject)
            ' Clearing FFilter lasts for the rest of the chain, so later Select, SelectModels and
            ' SelectModelsPage calls run without it too.
            If SelectAll Then FFilter = Nothing
            Dim Result = Found()
            ' Distinct keeps the first object for each ID, in Found order.
            If Distinct Then Result = Result.GroupBy(Function(O) O.ID).Select(Function(G) G.First())
            Return Result.ToList()
        End Function

        Public Function SelectModels(GetModel As Func(Of DataRow, ObjectType, Object), Requisites As IEnumerable(Of String)) As IEnumerable(Of IDataObjectModel)
            Return ContentRows.Models(Found(), Requisites, GetModel)
        End Function

        ''' <summary>One page of the models; pages are numbered from 0.</summary>
        Public Function SelectModelsPage(PageNumber As Integer, PageSize As Integer, GetModel As Func(Of DataRow, ObjectType, Object),
                                         Requisites As IEnumerable(Of String)) As IEnumerable(Of IDataObjectModel)
            ' Pages are ordered by Name, unlike SelectModels, which keeps Found order. For
            ' example, PageNumber 2 with PageSize 20 skips 40 objects and takes the next 20.
            Return ContentRows.Models(Found().OrderBy(Function(O) O.Name).Skip(PageNumber * PageSize).Take(PageSize), Requisites, GetModel)
        End Function
    End Class

End Namespace
