Imports System.IO
Imports SBRSE.Server

Namespace API

    ''' <summary>The arguments of the export and import events: the version and its file.</summary>
    Public Class EDocumentEventArgs
        Inherits EventArgs
        Public ReadOnly Property Version As EDocumentVersion
        Public ReadOnly Property FileName As String
        Public ReadOnly Property Mode As EDocument.ExportMode

        Public Sub New(Version As EDocumentVersion, FileName As String, Mode As EDocument.ExportMode)
            Me.Version = Version
            Me.FileName = FileName
            Me.Mode = Mode
        End Sub
    End Class

    Public Delegate Sub EDocumentEventHandler(Sender As Object, Args As EDocumentEventArgs)

    ''' <summary>An electronic document: its card, its versions and their files.</summary>
    Public Class EDocument
        Inherits EncryptedDataObject

        Public Enum ExportMode
            View = 0
            Edit = 1
        End Enum

        Public Enum ExportedSignaturesType
            None = 0
            All = 1
        End Enum

        ''' <summary>
        ''' Shared events, so one handler sees the exports and imports of every document. The sender
        ''' is the version's document.
        ''' </summary>
        Public Shared Event BeforeExport As EDocumentEventHandler
        Public Shared Event AfterExport As EDocumentEventHandler
        Public Shared Event BeforeImport As EDocumentEventHandler
        Public Shared Event AfterImport As EDocumentEventHandler

        Friend Sub New(Data As ObjectData, Context As Context)
            MyBase.New(Data, Context)
        End Sub

        Public Overrides ReadOnly Property Type As ObjectType
            Get
                Return ObjectType.EDocument
            End Get
        End Property

        Friend Overrides ReadOnly Property Factory As BaseDataObjectFactory
            Get
                Return OwnerContext.EDocuments
            End Get
        End Property

        ''' <summary>The editor in the high bits, the sign type's code in the low four.</summary>
        Public Overrides ReadOnly Property SubType As Integer
            Get
                ' The editor's ID is shifted four bits left and ORed with the low four bits of the
                ' sign type's first character. Editor 5 with sign type "3" gives (5 << 4) Or (51
                ' And 15) = 80 Or 3 = 83. A missing type reads "0", and an empty one is padded to
                ' "0", so either adds 0.
                Return (If(Editor Is Nothing, 0, Editor.ID) << 4) Or (Asc(CStr(If(FData.Value("SignType"), "0")).PadRight(1, "0"c).Chars(0)) And 15)
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return Text("Code")
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return Text("Description")
            End Get
        End Property

        Public ReadOnly Property Editor As EDocumentEditor
            Get
                ' The stored editor ID is resolved through the editors reference on each read. The
                ' result is Nothing when the ID does not parse or no record has it.
                Return OwnerContext.EDocuments.DocumentEditorByID(FData.Value("Editor"))
            End Get
        End Property

        Public ReadOnly Property Kind As EDocumentKind
            Get
                Return OwnerContext.EDocuments.DocumentKindByID(FData.Value("Kind"))
            End Get
        End Property

        Public ReadOnly Property CardType As EDocumentCardType
            Get
                ' A missing CardType counts as 0. Only a stored value that CInt cannot convert
                ' throws.
                Return OwnerContext.EDocuments.DocumentCardTypes.FirstOrDefault(Function(C) C.ID = CInt(If(FData.Value("CardType"), 0)))
            End Get
        End Property

        Public ReadOnly Property LifeCycleStage As EDocumentLifeCycleStage
            Get
                Dim DocKind = Kind
                Dim StageName = Text("LifeStageName")
                ' No kind, or a stage name the kind does not list, gives Nothing instead of a
                ' KeyNotFoundException.
                If DocKind Is Nothing OrElse Not DocKind.LifeCycleStages.ContainsKey(StageName) Then Return Nothing
                Return DocKind.LifeCycleStages(StageName)
            End Get
        End Property

        Public ReadOnly Property IsInArchiveStorage As Boolean
            Get
                ' Only the exact text "Y" counts as true.
                Return Text("ArchiveStorage") = "Y"
            End Get
        End Property

        Public ReadOnly Property LastModifiedText As Date
            Get
                Return Modified
            End Get
        End Property

        ''' <summary>The lock of the document taken out of the database for editing; taking or leaving it changes the document.</summary>
        Public ReadOnly Property DatabaseLock As ILock
            Get
                ' Setting or clearing this lock also calls Touch, so the document and the folders
                ' holding it get a new Modified time. GlobalLock does not do this.
                Return New ObjectLock(OwnerContext, Function() FData.DatabaseLock,
                                      Sub(L)
                                          FData.DatabaseLock = L
                                          Touch()
                                      End Sub)
            End Get
        End Property

        Public ReadOnly Property Versions As IEnumerable(Of EDocumentVersion)
            Get
                ' Ordered by Number and copied to a list, so callers get a fixed snapshot. Each
                ' read wraps the versions anew.
                Return FData.Versions.OrderBy(Function(V) V.Number).Select(Function(V) New EDocumentVersion(Me, V)).ToList()
            End Get
        End Property

        ''' <summary>The newest actual version, else the newest; throws when there is none.</summary>
        Public ReadOnly Property LastActualVersion As EDocumentVersion
            Get
                Dim All = Versions
                If Not All.Any() Then Throw New Exceptions.NotFoundException("The document has no versions: " & ID)
                ' With version 1 Actual, version 2 Actual and version 3 Draft, the result is
                ' version 2. With no Actual version at all, it is version 3, the last by number.
                Return If(All.LastOrDefault(Function(V) V.CurrentLifeStage = EDocumentVersion.LifeStage.Actual), All.Last())
            End Get
        End Property

        Public ReadOnly Property DocumentHistory As IEnumerable(Of EDocumentHistoryEntry)
            Get
                ' Each stored entry is wrapped with the context, so its user can be resolved
                ' later.
                Return FData.History.Select(Function(H) New EDocumentHistoryEntry(H, OwnerContext)).ToList()
            End Get
        End Property

        Public ReadOnly Property HasBoundDocuments As Boolean
            Get
                ' Bound holds links of several kinds. Only document links count here.
                Return FData.Bound.Any(Function(B) B.Type = "EDOC")
            End Get
        End Property

        ''' <summary>The documents bound to this one (the Boolean asks for the whole list, the filter is unused).</summary>
        Public Function GetBoundDocuments(All As Boolean, Filter As Object) As IEnumerable(Of EDocument)
            ' Links whose document can no longer be found are dropped from the result.
            Return FData.Bound.Where(Function(B) B.Type = "EDOC").
                Select(Function(B) OwnerContext.EDocuments.GetDocumentByID(B.ID)).Where(Function(D) D IsNot Nothing).ToList()
        End Function

        ''' <summary>Binds the two documents to each other.</summary>
        Public Function Bind(Document As EDocument) As Boolean
            SyncLock OwnerContext.Store
                ' Binding a document to itself, or to one already bound by ID, returns False and
                ' changes nothing.
                If Document.ID = ID OrElse FData.Bound.Any(Function(B) B.ID = Document.ID) Then Return False
                ' Both sides are recorded, so each document holds a link to the other.
                FData.Bound.Add(New Link(Document).ToData())
                Document.FData.Bound.Add(New Link(Me).ToData())
            End SyncLock
            ' Touch runs after the store lock is released, and it stamps only this document and
            ' its folders.
            Touch()
            Return True
        End Function

        Public Function UnBind(Document As EDocument) As Boolean
            Dim Removed As Integer
            SyncLock OwnerContext.Store
                ' Removes every link with that ID on this side, of any kind, and the reverse links
                ' on the other side. The result counts only this side.
                Removed = FData.Bound.RemoveAll(Function(B) B.ID = Document.ID)
                Document.FData.Bound.RemoveAll(Function(B) B.ID = ID)
            End SyncLock
            If Removed > 0 Then Touch()
            Return Removed > 0
        End Function

        Friend Shared Sub OnExport(Before As Boolean, Version As EDocumentVersion, FileName As String, Mode As ExportMode)
            If Before Then
                ' Both events are raised with the same arguments the caller passed. Handlers run
                ' on the caller's thread before the method continues.
                RaiseEvent BeforeExport(Version.Document, New EDocumentEventArgs(Version, FileName, Mode))
            Else
                RaiseEvent AfterExport(Version.Document, New EDocumentEventArgs(Version, FileName, Mode))
            End If
        End Sub

        Friend Shared Sub OnImport(Before As Boolean, Version As EDocumentVersion, FileName As String)
            If Before Then
                ' Imports always report Edit mode.
                RaiseEvent BeforeImport(Version.Document, New EDocumentEventArgs(Version, FileName, ExportMode.Edit))
            Else
                RaiseEvent AfterImport(Version.Document, New EDocumentEventArgs(Version, FileName, ExportMode.Edit))
            End If
        End Sub
    End Class

    ''' <summary>A version of a document, with its file.</summary>
    Public Class EDocumentVersion

        Public Enum LifeStage
            Draft = 1
            Actual = 2
            Obsolete = 3
        End Enum

        ''' <summary>
        ''' The version's raw record inside the document's data. Edits made through it are seen by
        ''' the document.
        ''' </summary>
        Friend ReadOnly FData As VersionData
        Private ReadOnly FDocument As EDocument

        Friend Sub New(Document As EDocument, Data As VersionData)
            FDocument = Document
            FData = Data
        End Sub

        Public ReadOnly Property Document As EDocument
            Get
                Return FDocument
            End Get
        End Property

        ''' <summary>The version's own ID, unique among all versions (Context.GetGlobalLockInfo finds it by that).</summary>
        Public ReadOnly Property ID As Integer
            Get
                Return FData.ID
            End Get
        End Property

        Public ReadOnly Property Number As Integer
            Get
                Return FData.Number
            End Get
        End Property

        Public ReadOnly Property Note As String
            Get
                Return If(FData.Note, "")
            End Get
        End Property

        Public ReadOnly Property IsNew As Boolean
            Get
                Return FDocument.IsNew
            End Get
        End Property

        Public ReadOnly Property IsHidden As Boolean
            Get
                Return FData.Hidden
            End Get
        End Property

        Public ReadOnly Property IsSigned As Boolean
            Get
                Return FData.Signed
            End Get
        End Property

        Public ReadOnly Property SignType As SignType
            Get
                Return CType(FData.SignType, SignType)
            End Get
        End Property

        Public ReadOnly Property CurrentLifeStage As LifeStage
            Get
                Return CType(FData.LifeStage, LifeStage)
            End Get
        End Property

        Public ReadOnly Property Author As User
            Get
                Return FDocument.OwnerContext.Users.GetUserByID(FData.Author)
            End Get
        End Property

        Public ReadOnly Property Editor As EDocumentEditor
            Get
                ' A version whose stored editor is 0 uses the document's editor.
                Return FDocument.OwnerContext.EDocuments.DocumentEditorByID(If(FData.Editor = 0, FDocument.FData.Value("Editor"), FData.Editor))
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                ' Decodes the whole base64 content just to count its bytes.
                Return Contents.Length
            End Get
        End Property

        Public ReadOnly Property ModifiedText As Date
            Get
                Return FData.Modified
            End Get
        End Property

        Public ReadOnly Property GlobalLock As ILock
            Get
                ' The lock that ExportToFile takes in Edit mode. Unlike DatabaseLock, changing it
                ' does not touch the document.
                Return New ObjectLock(FDocument.OwnerContext, Function() FData.GlobalLock, Sub(L) FData.GlobalLock = L)
            End Get
        End Property

        ''' <summary>The lock of the version in the database; taking or leaving it changes the document.</summary>
        Public ReadOnly Property DatabaseLock As ILock
            Get
                Return New ObjectLock(FDocument.OwnerContext, Function() FData.DatabaseLock,
                                      Sub(L)
                                          FData.DatabaseLock = L
                                          FDocument.Touch()
                                      End Sub)
            End Get
        End Property

        Public ReadOnly Property Body As EDocumentBody
            Get
                Return New EDocumentBody(Me)
            End Get
        End Property

        Friend ReadOnly Property Contents As Byte()
            Get
                ' The content is kept as base64. A missing one decodes to an empty array.
                Return Convert.FromBase64String(If(FData.Content, ""))
            End Get
        End Property
    End Class

    ''' <summary>The file of a version: exported to a file or a buffer.</summary>
    Public Class EDocumentBody

        Public Enum NativeExportTarget
            File = 0
            Buffer = 1
        End Enum

        Private ReadOnly FVersion As EDocumentVersion

        Friend Sub New(Version As EDocumentVersion)
            FVersion = Version
        End Sub

        ''' <summary>Files are kept by the server and are written straight to a file.</summary>
        Public Function ExportTarget(Mode As EDocument.ExportMode, Locked As Boolean) As NativeExportTarget
            ' Ignores both arguments and always answers File.
            Return NativeExportTarget.File
        End Function

        ''' <summary>
        ''' Writes the version's file, over an earlier one even if that was left read-only; in Edit
        ''' mode the version is locked for this context first.
        ''' </summary>
        Public Function ExportToFile(Mode As EDocument.ExportMode, FileName As String, Locked As Boolean,
                                     Signatures As EDocument.ExportedSignaturesType) As Boolean
            ' BeforeExport is raised before the lock attempt. A failed Edit lock therefore returns
            ' False after BeforeExport and without AfterExport.
            EDocument.OnExport(True, FVersion, FileName, Mode)
            ' Edit mode needs this context to hold or take the version's global lock. View mode
            ' never locks.
            If Mode = EDocument.ExportMode.Edit AndAlso Not FVersion.GlobalLock.TryLock() Then Return False
            ' Clearing ReadOnly first lets WriteAllBytes replace the old file. Without it,
            ' WriteAllBytes throws an UnauthorizedAccessException on a read-only file.
            If File.Exists(FileName) Then File.SetAttributes(FileName, File.GetAttributes(FileName) And Not FileAttributes.ReadOnly)
            File.WriteAllBytes(FileName, FVersion.Contents)
            EDocument.OnExport(False, FVersion, FileName, Mode)
            Return True
        End Function

        ''' <summary>Copies the version's file into the buffer and returns its length.</summary>
        Public Function ExportToBuffer(Mode As EDocument.ExportMode, FileName As String, ByRef Buffer As Byte(), Locked As Boolean) As Integer
            EDocument.OnExport(True, FVersion, FileName, Mode)
            ' The buffer is replaced by a fresh array rather than filled. Mode, FileName and
            ' Locked only reach the event handlers.
            Buffer = FVersion.Contents
            EDocument.OnExport(False, FVersion, FileName, Mode)
            Return Buffer.Length
        End Function
    End Class

    ''' <summary>A record of the reference of a standard document kind: an editor, a kind, a card type.</summary>
    Public MustInherit Class DocumentReferenceItem
        Friend ReadOnly FData As ObjectData

        Friend Sub New(Data As ObjectData)
            FData = Data
        End Sub

        Public ReadOnly Property ID As Integer
            Get
                Return FData.ID
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                ' A missing code reads as "".
                Return CStr(If(FData.Value(SBRSE.Constants.ReferenceRequisites.REQ_CODE), ""))
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return CStr(If(FData.Value(SBRSE.Constants.ReferenceRequisites.REQ_NAME), ""))
            End Get
        End Property
    End Class

    Public Class EDocumentEditor
        Inherits DocumentReferenceItem

        Friend Sub New(Data As ObjectData)
            MyBase.New(Data)
        End Sub

        ''' <summary>The extension of the editor's files, without the dot.</summary>
        Public ReadOnly Property Extension As String
            Get
                ' A missing extension reads as "".
                Return CStr(If(FData.Value("Extension"), ""))
            End Get
        End Property

        Public ReadOnly Property CloseObservingType As Integer
            Get
                ' A missing value reads as 0.
                Return CInt(If(FData.Value("CloseObservingType"), 0))
            End Get
        End Property
    End Class

    Public Class EDocumentKind
        Inherits DocumentReferenceItem

        Friend Sub New(Data As ObjectData)
            MyBase.New(Data)
        End Sub

        Public ReadOnly Property AllowMultipleActiveVersions As Boolean
            Get
                ' CStr turns a missing value into "", which fails the test, so the default is
                ' False.
                Return CStr(FData.Value("AllowMultipleActiveVersions")) = "Y"
            End Get
        End Property

        ''' <summary>The stages of the kind's life cycle, by name.</summary>
        Public ReadOnly Property LifeCycleStages As Dictionary(Of String, EDocumentLifeCycleStage)
            Get
                Dim Result As New Dictionary(Of String, EDocumentLifeCycleStage)
                Dim Index As Integer = 0
                ' Stages are the ';'-separated names, numbered from 1 in order. "Draft;
                ' Review;;Done" gives Draft 1, Review 2 and Done 3, because empty entries are
                ' dropped before counting. A repeated name keeps its later index.
                For Each StageName In CStr(If(FData.Value("LifeCycleStages"), "")).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Index += 1
                    Result(StageName.Trim()) = New EDocumentLifeCycleStage(StageName.Trim(), Index)
                Next
                Return Result
            End Get
        End Property
    End Class

    <Serializable()>
    Public Class EDocumentLifeCycleStage
        Public ReadOnly Property Name As String
        Public ReadOnly Property Index As Integer

        Public Sub New(Name As String, Index As Integer)
            Me.Name = Name
            Me.Index = Index
        End Sub
    End Class

    Public Class EDocumentCardType
        Inherits DocumentReferenceItem

        Friend Sub New(Data As ObjectData)
            MyBase.New(Data)
        End Sub

        Public ReadOnly Property Caption As String
            Get
                Return Name
            End Get
        End Property

        ''' <summary>The type of card the card type extends.</summary>
        Public ReadOnly Property TypeID As Integer
            Get
                ' A missing value reads as 0.
                Return CInt(If(FData.Value("TypeID"), 0))
            End Get
        End Property
    End Class

    Public Class EDocumentHistoryEntry
        Private ReadOnly FData As HistoryData
        Private ReadOnly FContext As Context

        Friend Sub New(Data As HistoryData, Context As Context)
            FData = Data
            FContext = Context
        End Sub

        Public ReadOnly Property ActionDate As Date
            Get
                Return FData.Date
            End Get
        End Property

        Public ReadOnly Property ActionText As String
            Get
                Return If(FData.Action, "")
            End Get
        End Property

        Public ReadOnly Property User As User
            Get
                ' The entry stores a user ID, resolved through the context's user list on each
                ' read.
                Return FContext.Users.GetUserByID(FData.User)
            End Get
        End Property

        Public ReadOnly Property VersionNumber As Integer
            Get
                Return FData.Version
            End Get
        End Property

        Public ReadOnly Property Detail As String
            Get
                Return If(FData.Detail, "")
            End Get
        End Property

        Public ReadOnly Property HostName As String
            Get
                Return If(FData.Host, "")
            End Get
        End Property
    End Class

    Public Class EDocumentFactory
        Inherits BaseDataObjectFactory

        Friend Sub New(Context As Context)
            MyBase.New(Context, ObjectType.EDocument)
        End Sub

        Public Function GetDocumentByID(ID As Integer) As EDocument
            ' FindObject returns only objects of the document kind, so DirectCast gets an
            ' EDocument or Nothing.
            Return DirectCast(FindObject(ID), EDocument)
        End Function

        Public Function GetDocumentByID(ID As Integer, Usage As DataObjectUsage) As EDocument
            ' The usage is ignored, and the result is the same as the plain lookup.
            Return GetDocumentByID(ID)
        End Function

        Public Function GetDocumentByID(ID As Integer, Requisites As IEnumerable(Of String), Flags As DataObjectQueryFlags) As EDocument
            ' The requisite list and flags are ignored. The whole object is returned, and FListed
            ' stays Nothing.
            Return GetDocumentByID(ID)
        End Function

        Public Function DocumentEditorByID(ID As Object) As EDocumentEditor
            ' Record takes the ID as an Integer or its text. An ID it cannot parse, or one with no
            ' record, gives Nothing.
            Dim Data = Record(SBRSE.Constants.DocumentEditorsReference.REFERENCE_NAME, ID)
            Return If(Data Is Nothing, Nothing, New EDocumentEditor(Data))
        End Function

        Public Function DocumentKindByID(ID As Object) As EDocumentKind
            Dim Data = Record(SBRSE.Constants.DocumentKindsReference.REFERENCE_NAME, ID)
            Return If(Data Is Nothing, Nothing, New EDocumentKind(Data))
        End Function

        Public Function DocumentTemplateByID(ID As Object) As ReferenceRecord
            Dim Ref = FactoryContext.References.Reference(SBRSE.Constants.DocumentTemplatesReference.REFERENCE_NAME)
            Dim Data = Record(SBRSE.Constants.DocumentTemplatesReference.REFERENCE_NAME, ID)
            ' The record is wrapped together with its reference, so it behaves like any other
            ' reference record.
            Return If(Data Is Nothing, Nothing, New ReferenceRecord(Data, FactoryContext, Ref))
        End Function

        Public ReadOnly Property DocumentCardTypes As IEnumerable(Of EDocumentCardType)
            Get
                Dim Ref = FactoryContext.Store.FindReference(SBRSE.Constants.DocumentCardTypesReference.REFERENCE_NAME)
                ' A missing reference gives an empty sequence instead of Nothing.
                If Ref Is Nothing Then Return Enumerable.Empty(Of EDocumentCardType)()
                Return Ref.Records.Select(Function(R) New EDocumentCardType(R)).ToList()
            End Get
        End Property
    End Class

End Namespace
