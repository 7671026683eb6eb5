Imports System.Globalization
Imports SBRSE.Exceptions
Imports SBRSE.Server

Namespace API

    ''' <summary>An object of the system with an identifier and a kind.</summary>
    Public MustInherit Class BaseObject(Of T)
        Public MustOverride ReadOnly Property ID As T
        Public MustOverride ReadOnly Property Type As ObjectType
    End Class

    ''' <summary>
    ''' A data object of the server (document, folder, job, task or reference record), read
    ''' and written through the store of the server stand-in on behalf of one user's context.
    ''' </summary>
    Public MustInherit Class BaseDataObject
        Inherits BaseObject(Of Integer)

        ''' <summary>
        ''' The raw record the object wraps. It is Friend so that requisites, links and locks can
        ''' read and write its fields directly. Save adds this same instance to the store, so edits
        ''' made through it after saving land in the store's record.
        ''' </summary>
        Friend ReadOnly FData As ObjectData
        ''' <summary>
        ''' Supplies the store, the current user, the user list and the references to every property
        ''' below.
        ''' </summary>
        Private ReadOnly FContext As Context

        Friend Sub New(Data As ObjectData, OwnerContext As Context)
            FData = Data
            FContext = OwnerContext
        End Sub

        Public Overrides ReadOnly Property ID As Integer
            Get
                Return FData.ID
            End Get
        End Property

        Public ReadOnly Property OwnerContext As Context
            Get
                Return FContext
            End Get
        End Property

        ''' <summary>True while the object has not been saved to the server.</summary>
        Public ReadOnly Property IsNew As Boolean
            Get
                ' Asks FindAny, the lookup Link.GetObject also uses, and not the FindObject test
                ' in Save. The object counts as new until its ID is found there.
                Return FContext.Store.FindAny(FData.ID) Is Nothing
            End Get
        End Property

        ''' <summary>The requisite's value as text; "" when it is not set.</summary>
        Protected Function Text(Name As String) As String
            ' A missing value becomes "" through If. Any other value goes through CStr, so a
            ' number comes back as its text.
            Return CStr(If(FData.Value(Name), ""))
        End Function

        Public Overridable ReadOnly Property Name As String
            Get
                Return Text("Name")
            End Get
        End Property

        ''' <summary>
        ''' Zero here. EDocument overrides it to pack the editor and the sign type into one number.
        ''' </summary>
        Public Overridable ReadOnly Property SubType As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property SearchRank As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property Status As UserObjectStatus
            Get
                ' The status is stored as a text mark. UserMarkConv converts it before the cast to
                ' the enum.
                Return CType(SBRSE.Data.UserMarkConv.FromString(FData.Value(SBRSE.Constants.EDMSEntityRequisites.REQ_STATUS)), UserObjectStatus)
            End Get
        End Property

        Public ReadOnly Property Created As Date
            Get
                ' DateValue maps a missing or DBNull value to Date.MinValue, so an incomplete card
                ' reads as MinValue rather than throwing.
                Return DateValue(FData.Value("Created"))
            End Get
        End Property

        Public ReadOnly Property Modified As Date
            Get
                Return DateValue(FData.Value("Modified"))
            End Get
        End Property

        Public ReadOnly Property Author As User
            Get
                ' The Author requisite holds a user ID, which the context's user list resolves on
                ' each read.
                Return FContext.Users.GetUserByID(FData.Value("Author"))
            End Get
        End Property

        ''' <summary>The requisites the object was read with (Nothing when read whole).</summary>
        Friend FListed As HashSet(Of String)

        ''' <summary>
        ''' The requisite; throws RequisiteNotFoundException for one the object lacks, or gives
        ''' Nothing when the object was read with a list that names it.
        ''' </summary>
        Public ReadOnly Property Requisites(Name As String) As Requisite
            Get
                ' Only the header section is searched, through the default argument of
                ' RequisitesDescriptions, so a table requisite of the same name is not found here.
                Dim Description = Factory.RequisitesDescriptions(Name)
                ' Either source is enough. A described requisite with no value yet, or a stored
                ' value with no description, both yield a Requisite.
                If Description Is Nothing AndAlso Not FData.Requisites.ContainsKey(Name) Then
                    If FListed IsNot Nothing AndAlso FListed.Contains(Name) Then Return Nothing
                    Throw New RequisiteNotFoundException(Name)
                End If
                ' A fresh wrapper is built on each call. It reads and writes FData live, so it
                ' never holds a stale copy of the value.
                Return New Requisite(Me, Name, Description)
            End Get
        End Property

        Public ReadOnly Property GlobalLock As ILock
            Get
                ' The ObjectLock reaches the lock field only through these two delegates. This
                ' lets the same lock class serve objects and versions alike.
                Return New ObjectLock(FContext, Function() FData.GlobalLock, Sub(L) FData.GlobalLock = L)
            End Get
        End Property

        ''' <summary>The factory of the object's kind, which holds its requisite descriptions.</summary>
        Friend MustOverride ReadOnly Property Factory As BaseDataObjectFactory

        ''' <summary>Stores the object in the server and marks it modified.</summary>
        Public Overridable Sub Save()
            ' Locking on the store serialises this with the other edits that lock the same
            ' instance: lock changes, binding and Touch.
            SyncLock FContext.Store
                ' Modified is stamped on every save, including a repeated save of an object that
                ' is already stored.
                FData.Requisites("Modified") = Date.Now
                ' Reference records are never added to the object list. Other objects are added
                ' only when FindObject lacks their ID, so saving twice adds no duplicate.
                If Me.Type <> ObjectType.ReferenceRecord AndAlso FContext.Store.FindObject(FData.ID) Is Nothing Then FContext.Store.Objects.Add(FData)
            End SyncLock
        End Sub

        ''' <summary>Marks the object and the folders that hold it modified.</summary>
        Friend Sub Touch()
            ' One timestamp is taken before the loop, so the object and all its parents get the
            ' identical value.
            Dim Now = Date.Now
            SyncLock FContext.Store
                FData.Requisites("Modified") = Now
                ' Each record that Parents yields for this ID is stamped with the same time.
                For Each Parent In FContext.Store.Parents(FData.ID)
                    Parent.Requisites("Modified") = Now
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Text is parsed with the invariant culture, so the stored form does not depend on the
        ''' user's culture. Text that does not parse makes Date.Parse throw a FormatException.
        ''' </summary>
        Friend Shared Function DateValue(Value As Object) As Date
            If Value Is Nothing OrElse IsDBNull(Value) Then Return Date.MinValue
            If TypeOf Value Is Date Then Return CDate(Value)
            Return Date.Parse(CStr(Value), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Creates the object of the kind that the data holds.</summary>
        Friend Shared Function Create(Data As ObjectData, Context As Context) As BaseDataObject
            ' Nothing in gives Nothing out, and so does an unknown type code, so callers must test
            ' the result.
            If Data Is Nothing Then Return Nothing
            Select Case Data.Type
                Case "EDOC" : Return New EDocument(Data, Context)
                Case "FOL" : Return New Folder(Data, Context)
                Case "JOB" : Return New Job(Data, Context)
                Case "TASK" : Return New Task(Data, Context)
                Case "COMP" : Return New ComponentToken(Data, Context)
                ' A record also needs its reference, which is looked up by the name the data
                ' carries.
                Case "REF" : Return New ReferenceRecord(Data, Context, Context.References.Reference(Data.Reference))
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' TypeOfCode below is its inverse. An unknown kind maps to "" here and an unknown code to
        ''' ObjectType.Any there, so a round trip holds only for the six listed kinds.
        ''' </summary>
        Friend Shared Function TypeCode(Type As ObjectType) As String
            Select Case Type
                Case ObjectType.EDocument : Return "EDOC"
                Case ObjectType.Folder : Return "FOL"
                Case ObjectType.Job : Return "JOB"
                Case ObjectType.Task : Return "TASK"
                Case ObjectType.ComponentToken : Return "COMP"
                Case ObjectType.ReferenceRecord : Return "REF"
                Case Else : Return ""
            End Select
        End Function

        Friend Shared Function TypeOfCode(Code As String) As ObjectType
            Select Case Code
                Case "EDOC" : Return ObjectType.EDocument
                Case "FOL" : Return ObjectType.Folder
                Case "JOB" : Return ObjectType.Job
                Case "TASK" : Return ObjectType.Task
                Case "COMP" : Return ObjectType.ComponentToken
                Case "REF" : Return ObjectType.ReferenceRecord
                Case Else : Return ObjectType.Any
            End Select
        End Function

        ''' <summary>The rights code of the current user on the object: his own, else everybody's.</summary>
        Friend Function RightsCode() As String
            ' The entry under the current user's login wins over the "*" entry for everybody. With
            ' entries for both, the login's code is used.
            Dim Code As String = Nothing
            If FData.Rights.TryGetValue(FContext.CurrentUser.Login, Code) Then Return Code
            If FData.Rights.TryGetValue("*", Code) Then Return Code
            ' With neither entry, this fixed code applies.
            Return "VEMD"
        End Function

        Friend ReadOnly Property UserRights As RightMode
            Get
                ' DocumentRightModeConv converts the code text to RightMode flags.
                Return CType(SBRSE.Data.DocumentRightModeConv.FromString(RightsCode()), RightMode)
            End Get
        End Property

        ''' <summary>The rights of the current user, strongest first, as the content rows give them.</summary>
        Public ReadOnly Property CurrentUserRights As AccessRights
            Get
                ' The mapping shifts one step: Delete gives Administrate, Modify gives Full, Edit
                ' gives Modify and View gives Read. A mode with both Delete and View therefore
                ' gives Administrate.
                Dim Rights = UserRights
                If (Rights And RightMode.Delete) <> 0 Then Return AccessRights.Administrate
                If (Rights And RightMode.Modify) <> 0 Then Return AccessRights.Full
                If (Rights And RightMode.Edit) <> 0 Then Return AccessRights.Modify
                If (Rights And RightMode.View) <> 0 Then Return AccessRights.Read
                Return AccessRights.None
            End Get
        End Property

        Public ReadOnly Property CanRead As Boolean
            Get
                ' Either the object's View flag or the context's blanket view access is enough.
                Return (UserRights And RightMode.View) <> 0 OrElse FContext.HasObjectViewAccess
            End Get
        End Property

        Public ReadOnly Property CanChange As Boolean
            Get
                ' Any one of Edit, Modify or Delete, or full access in the context, allows
                ' changes. View alone does not.
                Return (UserRights And (RightMode.Edit Or RightMode.Modify Or RightMode.Delete)) <> 0 OrElse FContext.HasObjectFullAccess
            End Get
        End Property

        Public ReadOnly Property IsReadOnlyRights As Boolean
            Get
                Return Not CanChange
            End Get
        End Property

    End Class

    ''' <summary>A data object whose contents may be encrypted: a document or a work.</summary>
    Public MustInherit Class EncryptedDataObject
        Inherits BaseDataObject

        Friend Sub New(Data As ObjectData, OwnerContext As Context)
            MyBase.New(Data, OwnerContext)
        End Sub

        Public ReadOnly Property EncryptionType As EncryptionType
            Get
                ' EncodeTypeConv converts the stored EncodeType text before the cast to the enum.
                Return CType(SBRSE.Data.EncodeTypeConv.FromString(FData.Value("EncodeType")), EncryptionType)
            End Get
        End Property

        Public ReadOnly Property IsEncrypted As Boolean
            Get
                ' Every type other than None counts as encrypted.
                Return EncryptionType <> EncryptionType.None
            End Get
        End Property

        Public ReadOnly Property EncryptionPluginName As String
            Get
                Return Text("PluginName")
            End Get
        End Property

        Public ReadOnly Property EncryptionPluginVersion As String
            Get
                Return Text("PluginVersion")
            End Get
        End Property
    End Class

    ''' <summary>The base of the factories: the kind of their objects and its requisite descriptions.</summary>
    Public Class BaseDataObjectFactory
        Private ReadOnly FContext As Context
        Private ReadOnly FContentType As ObjectType

        Friend Sub New(Context As Context, ContentType As ObjectType)
            FContext = Context
            FContentType = ContentType
        End Sub

        Public ReadOnly Property ContentType As ObjectType
            Get
                Return FContentType
            End Get
        End Property

        Public ReadOnly Property FactoryContext As Context
            Get
                Return FContext
            End Get
        End Property

        ''' <summary>The descriptions of the kind's requisites, as the server holds them.</summary>
        Friend Overridable ReadOnly Property Descriptions As IEnumerable(Of RequisiteData)
            Get
                ' TryGetValue fills Result only on a hit. The store keys descriptions by the
                ' kind's type code, as TypeCode gives it.
                Dim Result As List(Of RequisiteData) = Nothing
                If FContext.Store.Descriptions.TryGetValue(BaseDataObject.TypeCode(FContentType), Result) Then Return Result
                ' A kind with no entry gives an empty sequence, so RequisitesDescriptions simply
                ' finds Nothing.
                Return Enumerable.Empty(Of RequisiteData)()
            End Get
        End Property

        ''' <summary>The record of the reference with the ID (an Integer, or its text); Nothing for none.</summary>
        Friend Function Record(ReferenceName As String, ID As Object) As ObjectData
            Dim Key As Integer
            ' ID may be an Integer, its text or DBNull. An Integer 12 becomes "12" and then 12
            ' again. Anything that does not parse, such as "12a", gives Nothing instead of
            ' throwing.
            If ID Is Nothing OrElse IsDBNull(ID) OrElse Not Integer.TryParse(CStr(ID), Key) Then Return Nothing
            Dim Ref = FContext.Store.FindReference(ReferenceName)
            ' The first record with the ID wins. A missing reference and a missing record both
            ' give Nothing.
            Return If(Ref Is Nothing, Nothing, Ref.Records.FirstOrDefault(Function(R) R.ID = Key))
        End Function

        ''' <summary>The object of the factory's kind with the ID; Nothing when the server has none.</summary>
        Friend Function FindObject(ID As Integer) As BaseDataObject
            Dim Data = FContext.Store.FindObject(ID)
            ' An object of another kind with the same ID yields Nothing. The DirectCast in
            ' GetDocumentByID therefore only sees an EDocument or Nothing.
            If Data Is Nothing OrElse Data.Type <> BaseDataObject.TypeCode(FContentType) Then Return Nothing
            Return BaseDataObject.Create(Data, FContext)
        End Function

        ''' <summary>The description of the requisite in the section; Nothing for an unknown one.</summary>
        Public ReadOnly Property RequisitesDescriptions(Name As String, Optional Section As RequisiteDescription.RequisiteSectionNumber = RequisiteDescription.RequisiteSectionNumber.Header) As RequisiteDescription
            Get
                ' Names match regardless of case, and sections through SectionOf. A description
                ' "NAME" in section "Main" therefore answers a request for "Name" in Header.
                Dim Data = Descriptions.FirstOrDefault(Function(D) String.Equals(D.Name, Name, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                 RequisiteDescription.SectionOf(D.Section) = Section)
                ' A new description wrapper is made on each call.
                Return If(Data Is Nothing, Nothing, New RequisiteDescription(Data))
            End Get
        End Property
    End Class

    Public Class RequisiteDescription

        ''' <summary>
        ''' Header and Main share the value 0, so they name the same section. SectionOf maps every
        ''' other section name to Table.
        ''' </summary>
        Public Enum RequisiteSectionNumber
            Header = 0
            Main = 0
            Table = 1
        End Enum

        Public Enum RequisiteType
            Unknown = 0
            [String] = 1
            [Integer] = 2
            Float = 3
            [Date] = 4
            Reference = 5
            ExtendedString = 6
            Text = 7
            Image = 8
        End Enum

        ''' <summary>
        ''' Friend so that Requisite.Rights can read the raw rights text.
        ''' </summary>
        Friend ReadOnly FData As RequisiteData

        Friend Sub New(Data As RequisiteData)
            FData = Data
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return FData.Name
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                ' Falls back to the name when no caption is stored.
                Return If(FData.Caption, FData.Name)
            End Get
        End Property

        Public ReadOnly Property Type As RequisiteType
            Get
                Dim Result As RequisiteType
                ' Parsed by member name regardless of case, so "integer" gives Integer. Numeric
                ' text also parses. Text that fails to parse gives Unknown.
                If [Enum].TryParse(FData.Type, True, Result) Then Return Result
                Return RequisiteType.Unknown
            End Get
        End Property

        ''' <summary>The reference a Reference requisite points into; "" for other requisites.</summary>
        Public ReadOnly Property ReferenceName As String
            Get
                Return If(FData.ReferenceName, "")
            End Get
        End Property

        ''' <summary>The width of the requisite's value.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return FData.Count
            End Get
        End Property

        Friend Shared Function SectionOf(Name As String) As RequisiteSectionNumber
            ' A missing or empty section name counts as Header, like Header and Main themselves.
            ' Every other name is Table.
            Return If(String.IsNullOrEmpty(Name) OrElse Name = "Header" OrElse Name = "Main",
                      RequisiteSectionNumber.Header, RequisiteSectionNumber.Table)
        End Function
    End Class

    ''' <summary>A requisite of a data object: its value, and its text for display.</summary>
    Public Class Requisite

        Public Enum RequisiteRightMode
            Full = 0
            [ReadOnly] = 1
            Hidden = 2
        End Enum

        Private ReadOnly FOwner As BaseDataObject
        Private ReadOnly FName As String
        ''' <summary>
        ''' Nothing when the object holds the value but the kind has no description for it.
        ''' </summary>
        Private ReadOnly FDescription As RequisiteDescription

        Friend Sub New(Owner As BaseDataObject, Name As String, Description As RequisiteDescription)
            FOwner = Owner
            FName = Name
            FDescription = Description
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return FName
            End Get
        End Property

        Public ReadOnly Property Description As RequisiteDescription
            Get
                ' Without a description, a bare one carrying only the name is made. Its type text
                ' is missing, so Type reads Unknown.
                Return If(FDescription, New RequisiteDescription(New RequisiteData With {.Name = FName}))
            End Get
        End Property

        Public ReadOnly Property Type As RequisiteDescription.RequisiteType
            Get
                Return Description.Type
            End Get
        End Property

        Public ReadOnly Property Rights As RequisiteRightMode
            Get
                Dim Result As RequisiteRightMode
                ' Only the text of a real description counts, parsed regardless of case. Otherwise
                ' the requisite is Full.
                If FDescription IsNot Nothing AndAlso [Enum].TryParse(FDescription.FData.Rights, True, Result) Then Return Result
                Return RequisiteRightMode.Full
            End Get
        End Property

        Public Property Value As Object
            Get
                ' Reads and writes go straight to the owner's data. Setting does not save or stamp
                ' Modified.
                Return FOwner.FData.Value(FName)
            End Get
            Set(value As Object)
                FOwner.FData.Requisites(FName) = value
            End Set
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Dim V = Value
                ' Nothing, DBNull and the empty string all count as null. Zero and False do not.
                Return V Is Nothing OrElse IsDBNull(V) OrElse (TypeOf V Is String AndAlso CStr(V) = "")
            End Get
        End Property

        ''' <summary>The referenced record of a Reference requisite.</summary>
        Private Function ReferencedRecord() As ReferenceRecord
            ' Only a non-null Reference requisite leads to a record.
            If Type <> RequisiteDescription.RequisiteType.Reference OrElse IsNull Then Return Nothing
            Dim Ref = FOwner.OwnerContext.References.GetReferenceByName(Description.ReferenceName)
            ' CInt converts the stored value. Text that is not a number makes it throw an
            ' InvalidCastException.
            Return If(Ref Is Nothing, Nothing, Ref.GetRecordByID(CInt(Value)))
        End Function

        Public ReadOnly Property DisplayValue As String
            Get
                If IsNull Then Return ""
                Select Case Type
                    ' Shows the record's name. It falls back to the raw value when the reference
                    ' or the record is not found.
                    Case RequisiteDescription.RequisiteType.Reference
                        Dim Record = ReferencedRecord()
                        Return If(Record Is Nothing, CStr(Value), Record.Name)
                    Case RequisiteDescription.RequisiteType.Date
                        ' Dates are formatted in the context's culture, not the thread's.
                        Return BaseDataObject.DateValue(Value).ToString(FOwner.OwnerContext.CurrentCultureInfo)
                    Case Else
                        Return CStr(Value)
                End Select
            End Get
        End Property

        ''' <summary>The code of the record a Reference requisite points to; Nothing for none.</summary>
        Public ReadOnly Property ReferenceRecordCode As String
            Get
                Dim Record = ReferencedRecord()
                ' The code is read from the record's data by the standard code requisite.
                Return If(Record Is Nothing, Nothing, CStr(Record.FData.Value(SBRSE.Constants.ReferenceRequisites.REQ_CODE)))
            End Get
        End Property

        ''' <summary>The bytes of an Image requisite, kept base64.</summary>
        Public ReadOnly Property AsBytes As Byte()
            Get
                ' A null value gives an empty array. Text that is not valid base64 makes
                ' FromBase64String throw a FormatException.
                Return If(IsNull, New Byte() {}, Convert.FromBase64String(CStr(Value)))
            End Get
        End Property
    End Class

    ''' <summary>The lock of an object or a version.</summary>
    Public Interface ILock
        ReadOnly Property IsLocked As Boolean
        ReadOnly Property IsLockedByMe As Boolean
        ReadOnly Property IsLockedByThis As Boolean
        ReadOnly Property LockTime As Date
        ReadOnly Property LockedByUser As String
        Function TryLock() As Boolean
        Function TryUnlock() As Boolean
    End Interface

    ''' <summary>
    ''' A lock kept in the server: locked by a user from one context. "By me" means the current
    ''' user, "by this" the current context.
    ''' </summary>
    Friend Class ObjectLock
        Implements ILock

        ''' <summary>
        ''' The context gives the user and the ID the lock is compared with, and the store it locks
        ''' on.
        ''' </summary>
        Private ReadOnly FContext As Context
        Private ReadOnly FGet As Func(Of LockData)
        Private ReadOnly FSet As Action(Of LockData)

        Friend Sub New(Context As Context, GetLock As Func(Of LockData), SetLock As Action(Of LockData))
            FContext = Context
            FGet = GetLock
            FSet = SetLock
        End Sub

        Public ReadOnly Property IsLocked As Boolean Implements ILock.IsLocked
            Get
                Return FGet() IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsLockedByMe As Boolean Implements ILock.IsLockedByMe
            Get
                Dim L = FGet()
                ' "By me" compares the holder with the current user's Name, regardless of case.
                Return L IsNot Nothing AndAlso String.Equals(L.User, FContext.CurrentUser.Name, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsLockedByThis As Boolean Implements ILock.IsLockedByThis
            Get
                Dim L = FGet()
                ' "By this" also needs the owner text to equal this context's ID. The same user in
                ' another context is therefore "by me" but not "by this".
                Return L IsNot Nothing AndAlso IsLockedByMe AndAlso L.Owner = FContext.ID.ToString()
            End Get
        End Property

        Public ReadOnly Property LockTime As Date Implements ILock.LockTime
            Get
                Dim L = FGet()
                Return If(L Is Nothing, Date.MinValue, L.Time)
            End Get
        End Property

        Public ReadOnly Property LockedByUser As String Implements ILock.LockedByUser
            Get
                Dim L = FGet()
                Return If(L Is Nothing, "", L.User)
            End Get
        End Property

        ''' <summary>Locks for this context; False when another context holds the lock.</summary>
        Public Function TryLock() As Boolean Implements ILock.TryLock
            ' The check and the set run under the store lock, so two contexts locking on the same
            ' store cannot both take a free lock.
            SyncLock FContext.Store
                ' When already locked, the result is True only if this context holds it. Relocking
                ' from the holder succeeds and changes nothing.
                If IsLocked Then Return IsLockedByThis
                FSet(New LockData With {.User = FContext.CurrentUser.Name, .Time = Date.Now, .Owner = FContext.ID.ToString()})
                Return True
            End SyncLock
        End Function

        Public Function TryUnlock() As Boolean Implements ILock.TryUnlock
            SyncLock FContext.Store
                ' Unlocking a free lock succeeds. Only the holding context may release a held one.
                If Not IsLocked Then Return True
                If Not IsLockedByThis Then Return False
                FSet(Nothing)
                Return True
            End SyncLock
        End Function
    End Class

    ''' <summary>Who holds a lock and since when.</summary>
    Public Class LockInfo
        Public ReadOnly Property IsLocked As Boolean
        Public ReadOnly Property LockedByUser As String
        Public ReadOnly Property LockTime As Date

        Friend Sub New(Lock As ILock)
            ' Copies the three values once. Later changes to the lock are not reflected.
            IsLocked = Lock.IsLocked
            LockedByUser = Lock.LockedByUser
            LockTime = Lock.LockTime
        End Sub
    End Class

    ''' <summary>A link to a data object: its ID, kind and, for a record, its reference.</summary>
    <Serializable()>
    Public Class Link
        Public Property ID As Integer
        Public Property Type As ObjectType
        ''' <summary>
        ''' Stays empty unless the link points to a reference record.
        ''' </summary>
        Public Property ReferenceName As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ID As Integer, Type As ObjectType, ReferenceName As String)
            Me.ID = ID
            Me.Type = Type
            Me.ReferenceName = ReferenceName
        End Sub

        Public Sub New(Obj As BaseDataObject)
            ' Only a reference record carries its reference's name into the link.
            Me.New(Obj.ID, Obj.Type, If(Obj.Type = ObjectType.ReferenceRecord, Obj.FData.Reference, ""))
        End Sub

        ''' <summary>The linked object; Nothing when the server has none.</summary>
        Public Function GetObject(Context As Context) As BaseDataObject
            Dim Data = Context.Store.FindAny(ID)
            ' The kind must match too. An ID that now belongs to an object of another kind gives
            ' Nothing.
            If Data Is Nothing OrElse BaseDataObject.TypeOfCode(Data.Type) <> Type Then Return Nothing
            Return BaseDataObject.Create(Data, Context)
        End Function

        Friend Function ToData() As LinkData
            ' A Nothing reference name is stored as "" in the data.
            Return New LinkData With {.ID = ID, .Type = BaseDataObject.TypeCode(Type), .Reference = If(ReferenceName, "")}
        End Function
    End Class

    ''' <summary>The model of a data object that the web services hand out.</summary>
    Public Interface IDataObjectModel
        ReadOnly Property Type As ObjectType
        ReadOnly Property ID As Integer
        Function Serialize() As String
    End Interface

End Namespace
