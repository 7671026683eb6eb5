' Builds the serializable view models that carry content-list items to the client: electronic
' documents, folders, reference records, tasks and jobs, plus a few small sub-models. Each item
' class has two constructors. One copies values from an already loaded data object. The other
' reads a DataRow from a list query and resolves users, editors, kinds and references through the
' factories on WebSession.Context. In both paths the base constructor runs first, and the derived
' constructor then fills or overwrites shared fields such as Name, Author and SubType.
Imports TelreLor.WebAccess.Models
Imports Newtonsoft.Json
Imports SBRSE.Data
Imports SBRSE.Constants
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Settings

#Region " Models for transforming data objects information for client "
Namespace Models
#Region " Content Items "

    ''' <summary>
    ''' View model for an electronic document item; besides the base fields it carries rights,
    ''' editor, lock, encryption and life-cycle data the client uses for the document.
    ''' </summary>
    <Serializable()>
    Public Class EDocumentContentItemViewModel
        Inherits BaseContentItemViewModel

        Public CurrentUserRights As AccessRights
        Public IsReadOnlyRights As Boolean
        Public Editor As EDocumentEditorModel
        Public DatabaseLock As LockModel
        Public EncryptionType As EncryptionType
        Public EncryptionPluginName As String
        Public EncryptionPluginVersion As String
        Public HasBoundDocuments As Boolean
        Public LifeCycleStage As EDocumentLifeCycleStage
        Public AllowMultipleActiveVersions As Boolean
        Public KindName As String

        #Region " Constructors "

        ''' <summary>
        ''' Copies every field straight from a loaded EDocument; BaseObject must be an EDocument, or
        ''' the DirectCast throws InvalidCastException.
        ''' </summary>
        Public Sub New(ByVal BaseObject As BaseDataObject, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(BaseObject, RequisitesForLoad)

            Dim EDoc As EDocument = DirectCast(BaseObject, EDocument)
            Me.CurrentUserRights = EDoc.CurrentUserRights
            Me.IsReadOnlyRights = EDoc.IsReadOnlyRights
            Me.Editor = New EDocumentEditorModel(EDoc.Editor)
            Me.DatabaseLock = New LockModel(EDoc.DatabaseLock)
            Me.EncryptionType = EDoc.EncryptionType
            Me.EncryptionPluginName = EDoc.EncryptionPluginName
            Me.EncryptionPluginVersion = EDoc.EncryptionPluginVersion
            Me.HasBoundDocuments = EDoc.HasBoundDocuments
            Me.LifeCycleStage = EDoc.LifeCycleStage
            Me.AllowMultipleActiveVersions = EDoc.Kind.AllowMultipleActiveVersions
            Me.KindName = EDoc.Kind.Name
        End Sub

        ''' <summary>
        ''' Fills the model from a document list row, which must hold the EDocumentRequisites
        ''' columns read below; users, the editor and the kind are resolved by ID through the
        ''' document factory.
        ''' </summary>
        Public Sub New(ByVal Row As DataRow, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(Row, RequisitesForLoad, WebSession.Context.EDocuments)

            Dim EdFactory As EDocumentFactory = WebSession.Context.EDocuments

            Me.Name = Row(EDocumentRequisites.REQ_NAME)
            Me.Created = Row(EDocumentRequisites.REQ_CREATED)
            Me.Modified = Row(EDocumentRequisites.REQ_MODIFIED)
            Me.Author = Row(EDocumentRequisites.REQ_AUTHOR)
            ' Author holds the user ID from the row, and the full name comes from a lookup of that
            ' ID in the context's users.
            Me.AuthorFullName = EdFactory.FactoryContext.Users.GetUserByID(Me.Author).FullName
            Me.EncryptionType = EncodeTypeConv.FromString(Row(EDocumentRequisites.REQ_ENCODE_TYPE))
            ' Plugin name and version are read only for encrypted documents; an unencrypted
            ' document gets empty strings for both.
            If Me.EncryptionType <> EncryptionType.None Then
                Me.EncryptionPluginName = Row(EDocumentRequisites.REQ_SESSION_KEY_PLUGIN_NAME)
                ' A null plugin version becomes an empty string instead of DBNull.
                Me.EncryptionPluginVersion = If(Row.IsNull(EDocumentRequisites.REQ_SESSION_KEY_PLUGIN_VERSION), "", Row(EDocumentRequisites.REQ_SESSION_KEY_PLUGIN_VERSION))
            Else
                Me.EncryptionPluginName = ""
                Me.EncryptionPluginVersion = ""
            End If

            Dim UserRights As RightMode
            ' A null rights code is treated as Edit, so the mapping below turns it into
            ' AccessRights.Modify.
            If Row.IsNull(EDocumentRequisites.REQ_USER_OBJECT_ACCESS_RIGHTS_CODE) Then
                UserRights = RightMode.Edit
            Else
                UserRights = DocumentRightModeConv.FromString(Row(EDocumentRequisites.REQ_USER_OBJECT_ACCESS_RIGHTS_CODE))
            End If

            ' The bit checks run from the strongest right down, and the first match wins, so a
            ' code with both Delete and View yields Administrate; a code with none of the four
            ' bits gives None.
            If (UserRights And RightMode.Delete) <> 0 Then
                Me.CurrentUserRights = AccessRights.Administrate
            ElseIf (UserRights And RightMode.Modify) <> 0 Then
                Me.CurrentUserRights = AccessRights.Full
            ElseIf (UserRights And RightMode.Edit) <> 0 Then
                Me.CurrentUserRights = AccessRights.Modify
            ElseIf (UserRights And RightMode.View) <> 0 Then
                Me.CurrentUserRights = AccessRights.Read
            Else
                Me.CurrentUserRights = AccessRights.None
            End If
            ' Only plain Read is raised, and only for unencrypted documents: view access in the
            ' context lifts it to Modify and full access lifts it to Administrate; full access is
            ' checked second, so with both flags the result is Administrate.
            If Me.CurrentUserRights = AccessRights.Read Then
                If (EdFactory.FactoryContext.HasObjectViewAccess) AndAlso (Me.EncryptionType = EncryptionType.None) Then Me.CurrentUserRights = AccessRights.Modify
                If (EdFactory.FactoryContext.HasObjectFullAccess) AndAlso (Me.EncryptionType = EncryptionType.None) Then Me.CurrentUserRights = AccessRights.Administrate
            End If
            ' Read-only means Read or any value ordered below it; it is computed after the raise
            ' above, so a raised document is not read-only.
            Me.IsReadOnlyRights = Me.CurrentUserRights <= AccessRights.Read

            Me.HasBoundDocuments = Row(EDocumentRequisites.REQ_HAS_BOUND_DOCUMENTS)

            ' The editor column holds an editor ID, which is resolved here and reused below in
            ' SubType.
            Dim CurrentEditor As EDocumentEditor = EdFactory.DocumentEditorByID(Row(EDocumentRequisites.REQ_EDITOR))
            Me.Editor = New EDocumentEditorModel(CurrentEditor)

            ' A null extractor gives an unlocked LockModel with DateTime.MinValue, an empty name
            ' and no context; otherwise the lock records the extract date and the extractor's user
            ' Name, not FullName.
            If Row.IsNull(EDocumentRequisites.REQ_EXTRACTOR) Then
                Me.DatabaseLock = New LockModel(False, DateTime.MinValue, "", Nothing)
            Else
                Dim ExtractorName As String = EdFactory.FactoryContext.Users.GetUserByID(Row(EDocumentRequisites.REQ_EXTRACTOR)).Name
                Me.DatabaseLock = New LockModel(True, Row(EDocumentRequisites.REQ_EXTRACT_DATE), ExtractorName, EdFactory.FactoryContext)
            End If

            ' Keeps only the low four bits of the first character code of the sign type; an empty
            ' sign-type string would make Chars(0) throw.
            Dim SignType As Integer = Asc(CStr(Row(EDocumentRequisites.REQ_SIGN_TYPE)).Chars(0)) And 15
            ' SubType packs the editor ID above those four bits. For example, editor ID 5 with
            ' sign character "A" (code 65; 65 And 15 = 1) gives (5 << 4) Or 1 = 81, so items that
            ' differ in editor or sign bits get different subtypes.
            Me.SubType = (Row(EDocumentRequisites.REQ_EDITOR) << 4) Or SignType

            Dim DocKind As EDocumentKind = EdFactory.DocumentKindByID(Row(EDocumentRequisites.REQ_KIND))
            ' DBNull.ToString returns an empty string, so a null stage name falls through to
            ' Nothing below.
            Dim DocStageName As String = Row(EDocumentRequisites.REQ_LIFE_STAGE_NAME).ToString()
            ' The stage is set only when the name is non-empty, the kind defines a stage
            ' dictionary, and that dictionary has the name as a key; otherwise LifeCycleStage is
            ' Nothing.
            If (Not String.IsNullOrEmpty(DocStageName)) AndAlso (DocKind.LifeCycleStages IsNot Nothing) AndAlso (DocKind.LifeCycleStages.ContainsKey(DocStageName)) Then
                Me.LifeCycleStage = DocKind.LifeCycleStages(DocStageName)
            Else
                Me.LifeCycleStage = Nothing
            End If
            Me.AllowMultipleActiveVersions = DocKind.AllowMultipleActiveVersions
            Me.KindName = DocKind.Name

        End Sub

        #End Region

    End Class


    ''' <summary>
    ''' View model for a folder item; neither constructor sets Contents, LastContentsUpdateDate or
    ''' Slice, so they stay at their defaults.
    ''' </summary>
    <Serializable()>
    Public Class FolderContentItemViewModel
        Inherits BaseContentItemViewModel

        Public FolderType As Folder.SpecFolderType
        Public ContentType As String
        Public HasSubFolders As Boolean
        Public IsNeedShowUnreadJobCount As Boolean
        Public ShowCoverOnly As Boolean
        Public CurrentUserRights As AccessRights
        Public ManagedFolderID As Integer
        Public IsManagedFolder As Boolean
        Public Contents As Dictionary(Of Integer, BaseContentItemViewModel) = Nothing
        Public LastContentsUpdateDate As DateTime
        Public Slice As Object

        #Region " Constructors "

        ''' <summary>
        ''' Copies from a loaded Folder, which BaseObject must be; the show-unread flag is true only
        ''' when the requisite value is exactly "Y".
        ''' </summary>
        Public Sub New(ByVal BaseObject As BaseDataObject, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(BaseObject, RequisitesForLoad)

            Dim FolderObj As Folder = DirectCast(BaseObject, Folder)
            ' ContentType is a String field, so the integer content type is stored here in its
            ' text form.
            Me.ContentType = CInt(FolderObj.ContentType)
            Me.FolderType = FolderObj.FolderType
            Me.HasSubFolders = FolderObj.HasSubFolders
            Me.IsNeedShowUnreadJobCount = FolderObj.Requisites(FolderRequisites.REQ_SHOW_UNREAD).Value = "Y"
            Me.ShowCoverOnly = FolderObj.ShowCoverOnly
            Me.CurrentUserRights = FolderObj.CurrentUserRights
            Me.ManagedFolderID = FolderObj.ManagedFolderID
            Me.IsManagedFolder = FolderObj.IsManagedFolder
        End Sub

        ''' <summary>
        ''' Fills the folder model from a folder list row. Several columns are optional and checked
        ''' with Columns.Contains, so narrower queries also work.
        ''' </summary>
        Public Sub New(ByVal Row As DataRow, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(Row, RequisitesForLoad, WebSession.Context.Folders)

            Dim FoldersFactory As FolderFactory = WebSession.Context.Folders
            Me.FolderType = FolderTypeConv.FromString(Row(FolderRequisites.REQ_FOLDER_TYPE))
            Me.Created = Row(FolderRequisites.REQ_CREATED)
            Me.Modified = Row(FolderRequisites.REQ_MODIFIED)
            Me.Author = Row(FolderRequisites.REQ_AUTHOR)
            ' The author's full name comes from a companion text column in the row, named SBRSE_
            ' plus the author requisite plus _Text, rather than from a user lookup.
            Me.AuthorFullName = Row(String.Format("SBRSE_{0}_Text", FolderRequisites.REQ_AUTHOR))

            Me.Name = Row(FolderRequisites.REQ_NAME)
            ' Inbox and Outbox folders owned by another user are renamed to the localized INBOX or
            ' OUTBOX word plus the owner's full name, so several users' folders can be told apart;
            ' the current user's own folders keep their stored name.
            If Me.FolderType = Folder.SpecFolderType.Inbox Then
                If Me.Author <> WebSession.Context.CurrentUser.ID Then
                    Me.Name = WebSession.Context.L("INBOX") & " " & Me.AuthorFullName
                End If
            ElseIf Me.FolderType = Folder.SpecFolderType.Outbox Then
                If Me.Author <> WebSession.Context.CurrentUser.ID Then
                    Me.Name = WebSession.Context.L("OUTBOX") & " " & Me.AuthorFullName
                End If
            End If

            ' For folders, SubType is taken from the content kind.
            Me.ContentType = ContentKindConv.FromString(Row(FolderRequisites.REQ_KIND))
            Me.SubType = Me.ContentType

            ' HasSubFolders compares against Miscellaneous.YES_VALUE, while the unread and
            ' cover-only flags compare against the literal "Y".
            Me.HasSubFolders = (Row(FolderRequisites.REQ_HAS_SUBFOLDERS) = Miscellaneous.YES_VALUE)
            Me.IsNeedShowUnreadJobCount = (Row(FolderRequisites.REQ_SHOW_UNREAD) = "Y")
            ' A query without the cover-only column yields False.
            If Row.Table.Columns.Contains(FolderRequisites.REQ_SHOW_COVER_ONLY) Then
                Me.ShowCoverOnly = (Row(FolderRequisites.REQ_SHOW_COVER_ONLY) = "Y")
            Else
                Me.ShowCoverOnly = False
            End If

            ' A missing column and a DBNull managed folder ID both give 0; the folder counts as
            ' managed only when the ID is greater than 0.
            If Row.Table.Columns.Contains(FolderRequisites.REQ_MANAGED_FOLDER_ID) Then
                If IsDBNull(Row.Item(FolderRequisites.REQ_MANAGED_FOLDER_ID)) Then
                    Me.ManagedFolderID = 0
                Else
                    Me.ManagedFolderID = Row.Item(FolderRequisites.REQ_MANAGED_FOLDER_ID)
                End If
                If Me.ManagedFolderID > 0 Then
                    Me.IsManagedFolder = True
                Else
                    Me.IsManagedFolder = False
                End If
            Else
                Me.ManagedFolderID = 0
                Me.IsManagedFolder = False
            End If

            ' Uses the same bit mapping as documents, with a null code treated as Edit; a row
            ' without the rights column gets None.
            If Row.Table.Columns.Contains(FolderRequisites.REQ_USER_OBJECT_ACCESS_RIGHTS_CODE) Then
                Dim UserRights As RightMode
                If Row.IsNull(FolderRequisites.REQ_USER_OBJECT_ACCESS_RIGHTS_CODE) Then
                    UserRights = RightMode.Edit
                Else
                    UserRights = FolderRightModeConv.FromString(Row(FolderRequisites.REQ_USER_OBJECT_ACCESS_RIGHTS_CODE))
                End If

                If (UserRights And RightMode.Delete) <> 0 Then
                    Me.CurrentUserRights = AccessRights.Administrate
                ElseIf (UserRights And RightMode.Modify) <> 0 Then
                    Me.CurrentUserRights = AccessRights.Full
                ElseIf (UserRights And RightMode.Edit) <> 0 Then
                    Me.CurrentUserRights = AccessRights.Modify
                ElseIf (UserRights And RightMode.View) <> 0 Then
                    Me.CurrentUserRights = AccessRights.Read
                Else
                    Me.CurrentUserRights = AccessRights.None
                End If
            Else
                Me.CurrentUserRights = AccessRights.None
            End If

            ' Unlike documents, folders raise any value up to Read, including None, with no
            ' encryption condition; full access wins over view access because it is checked
            ' second.
            If Me.CurrentUserRights <= AccessRights.Read Then
                If FoldersFactory.FactoryContext.HasObjectViewAccess Then Me.CurrentUserRights = AccessRights.Modify
                If FoldersFactory.FactoryContext.HasObjectFullAccess Then Me.CurrentUserRights = AccessRights.Administrate
            End If

        End Sub

        ''' <summary>
        ''' Packs an object ID and type into one Integer key: the ID moves up two bits and only the
        ''' low two bits of the type are kept. For example, ID 10 with type value 2 gives (10
        ''' &lt;&lt; 2) Or 2 = 42. Keys stay distinct only for IDs below 2^29 and for types that
        ''' differ in their low two bits.
        ''' </summary>
        Public Shared Function GetContentKey(ByVal ObjectType As ObjectType, ByVal ObjectID As Integer) As Integer
            Return (ObjectID << 2) Or (ObjectType And 3)
        End Function

        #End Region

    End Class

    ''' <summary>
    ''' View model for a record of a reference; it carries the parent reference's name and caption,
    ''' and neither constructor sets Styles.
    ''' </summary>
    <Serializable()>
    Public Class ReferenceRecordContentItemViewModel
        Inherits BaseContentItemViewModel

        Public ParentReference As ReferenceModel
        Public Styles As Grid.GridRowStyle

        #Region " Constructors "

        Public Sub New(ByVal BaseObject As BaseDataObject, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(BaseObject, RequisitesForLoad)

            Dim RecordObj As API.ReferenceRecord = DirectCast(BaseObject, API.ReferenceRecord)
            Me.ParentReference = New ReferenceModel(RecordObj.ParentReference)
        End Sub

        ''' <summary>
        ''' The row's REQ_VID column identifies the parent reference; it is resolved once for the
        ''' base constructor and again here for the local fields.
        ''' </summary>
        Public Sub New(ByVal Row As DataRow, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(Row, RequisitesForLoad, WebSession.Context.References.GetReferenceByID(Row(MainSectionRequisites.REQ_VID)))

            Dim ReferenceObject As API.Reference = WebSession.Context.References.GetReferenceByID(Row(MainSectionRequisites.REQ_VID))

            ' Any standard column may be null here: the name becomes "", dates become
            ' DateTime.MinValue, and a missing author becomes "0" with an empty full name.
            If Row.IsNull(ReferenceRequisites.REQ_NAME) Then
                Me.Name = ""
            Else
                Me.Name = Row(ReferenceRequisites.REQ_NAME)
            End If

            If Row.IsNull(ReferenceRequisites.REQ_MODIFIED) Then
                Me.Modified = DateTime.MinValue
            Else
                Me.Modified = CDate(Row(ReferenceRequisites.REQ_MODIFIED))
            End If

            If Row.IsNull(ReferenceRequisites.REQ_AUTHOR) Then
                Me.Author = CStr(0)
                Me.AuthorFullName = ""
            Else
                Me.Author = Row(ReferenceRequisites.REQ_AUTHOR)
                Me.AuthorFullName = ReferenceObject.FactoryContext.Users.GetUserByID(Me.Author).FullName
            End If

            If Row.IsNull(ReferenceRequisites.REQ_CREATED) Then
                Me.Created = DateTime.MinValue
            Else
                Me.Created = CDate(Row(ReferenceRequisites.REQ_CREATED))
            End If

            Me.ParentReference = New ReferenceModel(ReferenceObject.Name, ReferenceObject.CaptionEd)
            ' SubType is the hash code of the parent reference name, so all records of one
            ' reference share a SubType.
            Me.SubType = Me.ParentReference.Name.GetHashCode
        End Sub

        #End Region

    End Class

    ''' <summary>
    ''' View model for a task item; adds whether the current user holds initiator rights.
    ''' </summary>
    <Serializable()>
    Public Class TaskContentItemViewModel
        Inherits CustomWorkContentItemViewModel

        Public HasUserInitiatorRights As Boolean

        #Region " Constructors "

        Public Sub New(ByVal BaseObject As BaseDataObject, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(BaseObject, RequisitesForLoad)

            Dim TaskObj As Task = DirectCast(BaseObject, Task)
            Me.HasUserInitiatorRights = TaskObj.HasUserInitiatorRights
        End Sub

        Public Sub New(ByVal Row As DataRow, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(Row, RequisitesForLoad, WebSession.Context.Tasks)

            ' All task rows get the same subtype, 0.
            Me.SubType = 0
            Me.Name = Row(CustomWorkRequisites.REQ_SUBJECT)
            ' When the start date is null, Created keeps whatever the base constructor set.
            If Not Row.IsNull(CustomWorkRequisites.REQ_START_DATE) Then Me.Created = Row(CustomWorkRequisites.REQ_START_DATE)
            Me.Modified = Row(CustomWorkRequisites.REQ_MODIFIED)
            Me.Author = Row(CustomWorkRequisites.REQ_AUTHOR)
            Me.AuthorFullName = Row(String.Format("SBRSE_{0}_Text", CustomWorkRequisites.REQ_AUTHOR))
            Me.State = WorkStateConv.FromString(Row(CustomWorkRequisites.REQ_TASK_STATE))
            Me.HasUserInitiatorRights = (Row(CustomWorkRequisites.REQ_HAS_INITIATOR_RIGHTS) = Miscellaneous.YES_VALUE)
        End Sub

        #End Region

    End Class

    ''' <summary>
    ''' View model for a job item; adds the job's kind, subject, state, read flag, performer rights
    ''' and active-subtask flag.
    ''' </summary>
    <Serializable()>
    Public Class JobContentItemViewModel
        Inherits CustomWorkContentItemViewModel

        Public Kind As Job.JobKind
        Public Subject As String
        Public JobState As CustomWork.WorkState
        Public IsRead As Boolean
        Public HasUserPerformerRights As Boolean
        Public HasActiveSubtasks As Boolean

        #Region " Constructors "

        Public Sub New(ByVal BaseObject As BaseDataObject, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(BaseObject, RequisitesForLoad)

            Dim JobObject As Job = DirectCast(BaseObject, Job)
            Me.JobState = JobObject.JobState
            Me.Kind = JobObject.Kind
            Me.Subject = JobObject.Subject
            Me.IsRead = JobObject.IsRead
            Me.HasUserPerformerRights = JobObject.HasUserPerformerRights
            Me.HasActiveSubtasks = JobObject.HasActiveSubtasks
        End Sub

        Public Sub New(ByVal Row As DataRow, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(Row, RequisitesForLoad, WebSession.Context.Jobs)

            ' Name and Subject are both read from the job subject column.
            Me.Name = Row(CustomWorkRequisites.REQ_JOB_SUBJECT)
            Me.Created = Row(CustomWorkRequisites.Jobs.REQ_START_DATE)
            Me.Modified = Row(CustomWorkRequisites.Jobs.REQ_MODIFIED)

            Me.Author = Row(CustomWorkRequisites.REQ_AUTHOR)
            Me.AuthorFullName = Row(String.Format("SBRSE_{0}_Text", CustomWorkRequisites.REQ_AUTHOR))
            ' State and kind are read from columns named by prefixing SBRSE_ to the requisite
            ' names, and the base State field mirrors JobState.
            Me.JobState = WorkStateConv.FromString(Row(String.Concat("SBRSE_", CustomWorkRequisites.Jobs.REQ_JOB_STATE)))
            Me.State = Me.JobState
            Me.Kind = JobKindConv.FromString(Row(String.Concat("SBRSE_", CustomWorkRequisites.Jobs.REQ_JOB_KIND)))
            ' For jobs, SubType is taken from the job kind.
            Me.SubType = Me.Kind
            Me.Subject = Row(CustomWorkRequisites.REQ_JOB_SUBJECT)
            Me.IsRead = (Row(CustomWorkRequisites.REQ_JOB_READED) = "Y")
            Me.HasUserPerformerRights = (Row(CustomWorkRequisites.REQ_HAS_PERFORMER_RIGHTS) = Miscellaneous.YES_VALUE)
            Me.HasActiveSubtasks = (Row(CustomWorkRequisites.REQ_JOB_HAS_ACTIVE_SUBTASKS) = "Y")
        End Sub

        #End Region

    End Class


    #End Region

#Region "Sub content models"

    ''' <summary>
    ''' Editor data the client uses for a document: ID, code, file extension, name, close-observing
    ''' type and a 32-pixel icon URL.
    ''' </summary>
    <Serializable()>
    Public Class EDocumentEditorModel
        Public EditorID As Integer
        Public EditorCode As String
        Public Extension As String
        Public Name As String
        Public CloseObservingType As Integer
        Public Icon32Url As String

        Public Sub New(ByVal Editor As EDocumentEditor)
            Me.EditorCode = Editor.Code
            Me.Extension = Editor.Extension
            Me.Name = Editor.Name
            Me.EditorID = Editor.ID
            Me.CloseObservingType = Editor.CloseObservingType
            ' The icon is chosen by file extension, so editors that share an extension get the
            ' same icon URL.
            Me.Icon32Url = Settings.View.ImgByExtension(Editor.Extension, 32)
        End Sub
    End Class

    ''' <summary>
    ''' Holds a reference's name and edit caption; the string constructor lets list rows build it
    ''' without a Reference object.
    ''' </summary>
    <Serializable()>
    Public Class ReferenceModel

        Public Name As String
        Public CaptionEd As String

        Public Sub New(ByVal Reference As API.Reference)
            Me.Name = Reference.Name
            Me.CaptionEd = Reference.CaptionEd
        End Sub

        Public Sub New(ByVal ReferenceName As String, ByVal CaptionEd As String)
            Me.Name = ReferenceName
            Me.CaptionEd = CaptionEd
        End Sub
    End Class

    ''' <summary>
    ''' Dialog data sent to the client. The constructor sets only the ID, type, instance ID, name
    ''' and caption, leaving the HTML, script, data and action strings empty and Width and Height at
    ''' 0.
    ''' </summary>
    <Serializable()>
    Public Class DialogModel
        Inherits BaseObjectModel

        Public InstanceID As String
        Public FType As ObjectType
        Public Name As String
        Public Caption As String
        Public Width As Integer
        Public Height As Integer
        Public TabsHtml As String = String.Empty
        Public FormHtml As String = String.Empty
        Public FormJS As String = String.Empty
        Public FormData As String = String.Empty
        Public Actions As String = String.Empty
        ''' <summary>
        ''' Json.NET skips WorkTree when serializing, so it never appears in the client JSON.
        ''' </summary>
        <JsonIgnore()>
        Public WorkTree As String
    
        Public Sub New(ByVal Dialog As Dialog)
            MyBase.New(Dialog.ID, ObjectType.Dialog)

            With Dialog
                InstanceID = .InstanceID
                Name = .Name
                Caption = .Caption
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Flat copy of a user's identifying fields and closed flag, tagged with ObjectType.User.
    ''' </summary>
    <Serializable()>
    Public Class UserModel
        Inherits BaseObjectModel


        Public FullName As String
        Public Login As String
        Public Code As String
        Public Name As String
        Public IsClosed As Boolean

        Public Sub New(ByVal User As User)
            MyBase.New(User.ID, ObjectType.User)

            FullName = User.FullName
            Login = User.Login
            Code = User.Code
            Name = User.Name
            IsClosed = User.IsClosed
        End Sub


    End Class


#End Region
End Namespace
#End Region
