' Turns platform data objects (jobs, tasks, electronic documents, folders and reference records)
' into view models of four kinds: full, card, content item and link. Requests by ID are first
' resolved through the session context, then dispatched by object type to the matching model
' constructor. Full job and task models get work-tree XML from a shared cache keyed by the
' family's main task ID, and document models get version lists from a shared cache keyed by
' document ID; both caches are checked against modification dates. Folder content models live in a
' per-instance dictionary that LoadFolderModelCache reads from a per-user file and
' SaveFolderModelCache writes back. That dictionary starts as Nothing, so LoadFolderModelCache
' must run before any folder lookup while the nesting-level setting is nonzero.
Option Explicit On

Imports System.IO
Imports System.Web
Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Collections.Concurrent
Imports TelreLor.Foundation.Data
Imports API = TelreLor.WebAccess.API
Imports Models = TelreLor.WebAccess.Models
Imports TelreLor.Foundation.Collections

Public Class ModelFactory

#Region "Nested classes"

    Private FUserContext As API.Context

#End Region

#Region "Fields"

    ''' <summary>
    ''' Per-instance map from folder ID to folder content model. It stays Nothing until
    ''' LoadFolderModelCache assigns either a deserialized dictionary or an empty one.
    ''' </summary>
    Private FFolderModelCache As ConcurrentDictionary(Of Integer, Models.FolderContentItemViewModel) = Nothing

    ''' <summary>
    ''' Shared by every factory instance and keyed by main task ID. While it is Nothing,
    ''' FillWorkTreeToModel reads every tree straight from the object.
    ''' </summary>
    Private Shared FWorkTreeCache As IRepository(Of Integer, WorkTreeCacheItem) = Nothing

    ''' <summary>
    ''' Shared by every factory instance and keyed by document ID. While it is Nothing,
    ''' FillVersionsToModel builds the version list on every call.
    ''' </summary>
    Private Shared FDocumentVersionsCache As IRepository(Of Integer, DocumentVersionsCacheItem) = Nothing

    ''' <summary>
    ''' Readable from anywhere, but the setter is Friend, so only code in this assembly can install
    ''' or replace the backing repository.
    ''' </summary>
    Public Shared Property WorkTreeCache As IRepository(Of Integer, WorkTreeCacheItem)
        Get
            Return FWorkTreeCache
        End Get
        Friend Set(ByVal value As IRepository(Of Integer, WorkTreeCacheItem))
            FWorkTreeCache = value
        End Set
    End Property

    Public Shared Property DocumentVersionsCache As IRepository(Of Integer, DocumentVersionsCacheItem)
        Get
            Return FDocumentVersionsCache
        End Get
        Friend Set(ByVal value As IRepository(Of Integer, DocumentVersionsCacheItem))
            FDocumentVersionsCache = value
        End Set
    End Property

#End Region

#Region "Constructor"

    Sub New(ByVal UserContext As API.Context)
        FUserContext = UserContext
    End Sub

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Full and Card load the whole object through GetObjectByLink and pass it to the object
    ''' overload. Content and Link go to ID-based loaders that fetch what their model needs. Any
    ''' other model type returns Nothing.
    ''' </summary>
    Public Function GetObjectModel(ByVal ID As Integer,
                                   ByVal ObjectType As API.ObjectType,
                                   Optional ByVal ReferenceCode As String = Nothing,
                                   Optional ByVal ModelType As WebAccess.ModelType = WebAccess.ModelType.Full,
                                   Optional ByVal RequisitesForLoad As IEnumerable(Of String) = Nothing) As Models.BaseObjectModel
        Select Case ModelType
            Case ModelType.Full, ModelType.Card
                Dim DataObject As API.BaseDataObject = Management.Utils.GetObjectByLink(New API.Link(ID, ObjectType, ReferenceCode))
                Return GetObjectModel(DataObject, ModelType)
            Case ModelType.Content
                Return GetObjectContentModel(ID, ObjectType, ReferenceCode, RequisitesForLoad)
            Case ModelType.Link
                Return GetObjectLinkModel(ID, ObjectType, ReferenceCode, RequisitesForLoad)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Overload for an object that is already loaded. A Nothing object or an unmatched model type
    ''' returns Nothing, so the private builders below can assume a non-null object.
    ''' </summary>
    Public Function GetObjectModel(ByVal DataObject As API.BaseDataObject,
                                   Optional ByVal ModelType As WebAccess.ModelType = WebAccess.ModelType.Full,
                                   Optional ByVal RequisitesForLoad As IEnumerable(Of String) = Nothing) As Models.BaseObjectModel
        If DataObject IsNot Nothing Then
            Select Case ModelType
                Case ModelType.Full, ModelType.Card
                    Return GetObjectFullModel(DataObject, ModelType)
                Case ModelType.Content
                    Return GetObjectContentModel(DataObject, RequisitesForLoad)
                Case ModelType.Link
                    Return GetObjectLinkModel(DataObject, RequisitesForLoad)
            End Select
        End If
        Return Nothing
    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Builds the concrete model for the object's type. Jobs and tasks get a work tree only when
    ''' ModelType is Full, so Card models never touch the work-tree cache. Documents get their
    ''' versions in both modes. Folders and reference records get only what their constructors read,
    ''' and any other type returns Nothing.
    ''' </summary>
    Private Function GetObjectFullModel(ByVal DataObject As API.BaseDataObject,
                                        Optional ByVal ModelType As WebAccess.ModelType = WebAccess.ModelType.Full) As Models.BaseObjectModel
        Dim Model As Models.BaseObjectModel = Nothing
        If DataObject IsNot Nothing Then
            Select Case DataObject.Type
                Case API.ObjectType.Job
                    Model = New Models.JobModel(DirectCast(DataObject, API.Job))
                    If (ModelType = ModelType.Full) Then
                        ' Job and Task are both cast to CustomWork and CustomWorkModel so they can
                        ' share one work-tree routine.
                        FillWorkTreeToModel(DirectCast(DataObject, API.CustomWork), DirectCast(Model, Models.CustomWorkModel))
                    End If
                Case API.ObjectType.Task
                    Model = New Models.TaskModel(DirectCast(DataObject, API.Task))
                    If (ModelType = ModelType.Full) Then
                        FillWorkTreeToModel(DirectCast(DataObject, API.CustomWork), DirectCast(Model, Models.CustomWorkModel))
                    End If
                Case API.ObjectType.EDocument
                    Model = New Models.EDocumentModel(DirectCast(DataObject, API.EDocument))
                    FillVersionsToModel(DirectCast(DataObject, API.EDocument), Model)
                Case API.ObjectType.Folder
                    Model = New Models.FolderModel(DirectCast(DataObject, API.Folder))
                Case API.ObjectType.ReferenceRecord
                    Model = New Models.ReferenceRecordModel(DirectCast(DataObject, API.ReferenceRecord))
            End Select
        End If
        Return Model
    End Function

    ''' <summary>
    ''' Loads the object through the collection for its type; tasks, jobs and documents are
    ''' requested with DataObjectUsage.Fake. An unlisted type leaves DataObject as Nothing, so the
    ''' result is Nothing.
    ''' </summary>
    Private Function GetObjectLinkModel(ByVal ObjectID As Integer,
                                        ByVal ObjectType As API.ObjectType,
                                        Optional ByVal ReferenceCode As String = Nothing,
                                        Optional ByVal RequisitesForLoad As IEnumerable(Of String) = Nothing) As Models.BaseObjectModel
        Dim DataObject As API.BaseDataObject = Nothing
        Select Case ObjectType
            Case API.ObjectType.ReferenceRecord
                ' Reference records are found through the reference named by ReferenceCode.
                DataObject = WebSession.Context.References(ReferenceCode).GetRecordByID(ObjectID)
            Case API.ObjectType.Task
                DataObject = WebSession.Context.Tasks.GetTaskByID(ObjectID, API.DataObjectUsage.Fake)
            Case API.ObjectType.Job
                DataObject = WebSession.Context.Jobs.GetJobByID(ObjectID, API.DataObjectUsage.Fake)
            Case API.ObjectType.EDocument
                DataObject = WebSession.Context.EDocuments.GetDocumentByID(ObjectID, API.DataObjectUsage.Fake)
            Case API.ObjectType.Folder
                DataObject = WebSession.Context.Folders.GetFolderByID(ObjectID)
        End Select
        Return GetObjectLinkModel(DataObject)
    End Function

    Private Function GetObjectLinkModel(ByVal DataObject As API.BaseDataObject,
                                        Optional ByVal RequisitesForLoad As IEnumerable(Of String) = Nothing) As Models.BaseObjectModel
        If DataObject IsNot Nothing Then
            ' A link model is the base model built from the object, with no type-specific data
            ' added.
            Return New Models.BaseObjectModel(DataObject)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' DataObject.Type is read before any check, so the caller must pass a non-null object. Folders
    ''' go through the folder cache with the object already in hand returned by the lambda, so
    ''' nothing is loaded a second time.
    ''' </summary>
    Private Function GetObjectContentModel(ByVal DataObject As API.BaseDataObject,
                                           Optional ByVal RequisitesForLoad As IEnumerable(Of String) = Nothing) As Models.BaseObjectModel
        Select Case DataObject.Type
            Case API.ObjectType.Folder
                Return GetFolderContentModelFromCacheOrCreateNew(DataObject.ID, DataObject.Modified, Integer.MaxValue, RequisitesForLoad, Function() DataObject)
            Case API.ObjectType.EDocument
                Return New Models.EDocumentContentItemViewModel(DataObject, RequisitesForLoad)
            Case API.ObjectType.Job
                Return New Models.JobContentItemViewModel(DataObject, RequisitesForLoad)
            Case API.ObjectType.Task
                Return New Models.TaskContentItemViewModel(DataObject, RequisitesForLoad)
            Case API.ObjectType.ReferenceRecord
                Return New Models.ReferenceRecordContentItemViewModel(DataObject, RequisitesForLoad)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Each type is fetched with CheckChangesOnly and the requested requisites. A folder first gets
    ''' a light fetch of only its modified date and unread job count, which is enough to test the
    ''' cache; the full folder is loaded by the lambda only when the cache misses or is stale. A
    ''' missing folder, an empty ReferenceCode or an unlisted type returns Nothing.
    ''' </summary>
    Private Function GetObjectContentModel(ByVal ObjectID As Integer,
                                           ByVal ObjectType As API.ObjectType,
                                           Optional ByVal ReferenceCode As String = Nothing,
                                           Optional ByVal RequisitesForLoad As IEnumerable(Of String) = Nothing) As Models.BaseContentItemViewModel
        Dim DataObject As API.BaseDataObject
        Select Case ObjectType
            Case API.ObjectType.Folder
                Dim Folder As API.Folder = WebSession.Context.Folders.GetFolderByID(ObjectID, {SBRSE.Constants.FolderRequisites.REQ_MODIFIED, SBRSE.Constants.FolderRequisites.REQ_UNREAD_JOB_COUNT}, API.DataObjectQueryFlags.CheckChangesOnly)
                If Folder IsNot Nothing Then
                    ' The lookup goes through WebSession.ModelFactory, so it uses the session
                    ' factory's folder cache rather than this instance's.
                    Return WebSession.ModelFactory.GetFolderContentModelFromCacheOrCreateNew(ObjectID, Folder.Modified, Integer.MaxValue, RequisitesForLoad, Function() WebSession.Context.Folders.GetFolderByID(ObjectID, RequisitesForLoad, API.DataObjectQueryFlags.Fake))
                End If
            Case API.ObjectType.EDocument
                DataObject = WebSession.Context.EDocuments.GetDocumentByID(ObjectID, RequisitesForLoad, API.DataObjectQueryFlags.CheckChangesOnly)
                Return New Models.EDocumentContentItemViewModel(DataObject, RequisitesForLoad)
            Case API.ObjectType.Job
                DataObject = WebSession.Context.Jobs.GetJobByID(ObjectID, RequisitesForLoad, API.DataObjectQueryFlags.CheckChangesOnly)
                Return New Models.JobContentItemViewModel(DataObject, RequisitesForLoad)
            Case API.ObjectType.Task
                DataObject = WebSession.Context.Tasks.GetTaskByID(ObjectID, RequisitesForLoad, API.DataObjectQueryFlags.CheckChangesOnly)
                Return New Models.TaskContentItemViewModel(DataObject, RequisitesForLoad)
            Case API.ObjectType.ReferenceRecord
                If Not String.IsNullOrEmpty(ReferenceCode) Then
                    DataObject = WebSession.Context.References(ReferenceCode).GetRecordByID(ObjectID, RequisitesForLoad, API.DataObjectQueryFlags.CheckChangesOnly)
                    Return New Models.ReferenceRecordContentItemViewModel(DataObject, RequisitesForLoad)
                End If
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Work-tree caching is skipped for new objects, for tasks that are in process or completed,
    ''' and for active jobs; these always read the live tree. Otherwise the cache key is the
    ''' family's main task ID: MainTaskID when it is positive, else a job's TaskID, else the
    ''' object's own ID. For example, a job with MainTaskID 0 and TaskID 42 uses key 42 and shares
    ''' that entry with task 42.
    ''' </summary>
    Private Sub FillWorkTreeToModel(ByRef CustomWork As API.CustomWork, ByRef Model As Models.CustomWorkModel)
        ' The query counter is bumped once for each cached lookup. The hit counter is bumped only
        ' when the stored XML is reused.
        Dim CacheQueryCount = WebServer.CustomWorkCacheQueryCounter, CacheHitCount = WebServer.CustomWorkCacheHitCounter
        If ModelFactory.WorkTreeCache IsNot Nothing AndAlso Not CustomWork.IsNew AndAlso
           Not (CustomWork.Type = API.ObjectType.Task And (CustomWork.State = API.CustomWork.WorkState.InProcess Or CustomWork.State = API.CustomWork.WorkState.Completed)) AndAlso
           Not (CustomWork.Type = API.ObjectType.Job And (CustomWork.State = API.CustomWork.WorkState.Active)) Then
            Dim MainTaskID As Integer = If(CustomWork.MainTaskID > 0, CustomWork.MainTaskID, If(CustomWork.Type = API.ObjectType.Job, DirectCast(CustomWork, API.Job).TaskID, CustomWork.ID))
            Dim ModifyDate As DateTime = CustomWork.TaskFamilyLastModifyDate
            Dim FamilyXml As String
            Try
                Dim CachedTaskFamily As WorkTreeCacheItem = ModelFactory.WorkTreeCache.GetData(MainTaskID)
                ' The entry is replaced only when the family's modify date is strictly later. An
                ' equal date counts as a hit. For example, a cached date of 12:00:00 and a family
                ' date of 12:00:00 reuse the stored XML, while 12:00:01 rereads the tree and
                ' updates the entry.
                If ModifyDate > CachedTaskFamily.ModifyDate Then
                    FamilyXml = CustomWork.WorkTree.OuterXml
                    ModelFactory.WorkTreeCache.Update(MainTaskID, New WorkTreeCacheItem(FamilyXml, ModifyDate))
                Else
                    CacheHitCount.Increment()
                    FamilyXml = CachedTaskFamily.WorkTree
                End If
            Catch ex As KeyNotFoundException
                FamilyXml = CustomWork.WorkTree.OuterXml
                ModelFactory.WorkTreeCache.Add(MainTaskID, New WorkTreeCacheItem(FamilyXml, ModifyDate))
            End Try
            CacheQueryCount.Increment()
            Model.WorkTree = FamilyXml
        Else
            ' Uncached states leave both counters untouched.
            Model.WorkTree = CustomWork.WorkTree.OuterXml
        End If
    End Sub

    ''' <summary>
    ''' DirectCast requires Model to be an EDocumentModel. With no cache, or for a new document, the
    ''' list is built from Document.Versions. In that case the last actual version comes from
    ''' Document.LastActualVersion, and if that fails the model keeps no last version and
    ''' CountActiveVersions is not set.
    ''' </summary>
    Private Sub FillVersionsToModel(ByVal Document As API.EDocument, ByVal Model As Models.BaseObjectModel)
        Dim VersionCache As DocumentVersionsCacheItem
        Dim VersionUpdated As Boolean = True
        Dim Versions As IEnumerable(Of Models.EDocumentVersionModel)
        Dim LastVersion As Models.EDocumentVersionModel = Nothing
        ' CanChange decides two things below: whether hidden versions are shown, and whether a
        ' cached list is good enough for this user.
        Dim isCanChangeUser As Boolean = Document.CanChange
        Dim CacheHitCount = WebServer.DocumentVersionsCacheHitCounter
        Dim CacheQueryCount = WebServer.DocumentVersionsCacheQueryCounter
        If ModelFactory.DocumentVersionsCache Is Nothing OrElse Document.IsNew Then
            With DirectCast(Model, Models.EDocumentModel)
                .Versions = (From ver In Document.Versions Select New Models.EDocumentVersionModel(ver)).ToList()
                Try
                    .LastActualVersion = New Models.EDocumentVersionModel(Document.LastActualVersion)
                    .CountActiveVersions = .GetCountActiveVersion
                Catch ex As Exception
                    .LastActualVersion = Nothing
                End Try
            End With
            Return
        End If

        Try
            VersionCache = ModelFactory.DocumentVersionsCache.GetData(Document.ID)
            ' The entry is rebuilt when the document was modified after it was cached, or when
            ' this user can change the document but the cached entry is not a full version list.
            ' New entries store this user's CanChange value. Hidden versions are filtered after
            ' the cache step, so one full list can serve users of both kinds.
            If Document.Modified > VersionCache.ModifyDate OrElse (isCanChangeUser And Not VersionCache.IsFullVersionList) Then
                Versions = (From ver In Document.Versions Select New Models.EDocumentVersionModel(ver)).ToList
                VersionCache = New DocumentVersionsCacheItem(Versions, Document.Modified, isCanChangeUser)
                ModelFactory.DocumentVersionsCache.Update(Document.ID, VersionCache)
            Else
                Versions = VersionCache.Versions.Select(Function(Ver) Ver.Copy()).ToList()
                CacheHitCount.Increment()

                ' Cached version models sit in a cache shared by all users, so on every cache
                ' hit the lock state is rewritten from the global lock info, and whether the
                ' database lock is the current user's, into this request's copies of them.
                ' Freshly built lists skip this loop.
                For Each Ver In Versions
                    ' For the database lock, only IsLockedByMe is recomputed; the other fields
                    ' come from the cached copy. User names are compared by upper-casing both
                    ' sides.
                    Ver.DatabaseLock.IsLockedByMe = Ver.DatabaseLock.IsLocked AndAlso Ver.DatabaseLock.LockedByUser.ToUpper = WebSession.Context.CurrentUser.Name.ToUpper
                    ' The global lock is queried once per version on every cache hit, so the cost
                    ' of a hit grows with the number of versions.
                    Dim lockInfo As API.LockInfo = WebSession.Context.GetGlobalLockInfo(Ver.ID, API.LockObjectType.EDocumentVersion)
                    Ver.Lock.IsLocked = lockInfo.IsLocked
                    If lockInfo.IsLocked Then
                        Ver.Lock.LockedByUser = lockInfo.LockedByUser
                        Ver.Lock.LockTime = lockInfo.LockTime
                        Ver.Lock.IsLockedByMe = lockInfo.LockedByUser.ToUpper = WebSession.Context.CurrentUser.Name.ToUpper
                    Else
                        ' Clearing every lock field matters because the copy still carries the
                        ' lock state the list was cached with.
                        Ver.Lock.LockedByUser = ""
                        Ver.Lock.LockTime = DateTime.MinValue
                        Ver.Lock.IsLockedByMe = False
                    End If
                Next
            End If
        Catch ex As KeyNotFoundException
            Versions = (From ver In Document.Versions Select New Models.EDocumentVersionModel(ver)).ToList
            VersionCache = New DocumentVersionsCacheItem(Versions, Document.Modified, isCanChangeUser)
            ModelFactory.DocumentVersionsCache.Add(Document.ID, VersionCache)
        End Try

        ' Counts every cached lookup, whether hit, refresh or miss, but not the uncached early
        ' return above.
        CacheQueryCount.Increment()

        ' Users who cannot change the document don't see hidden versions. Filtering a local list
        ' keeps the cached list complete.
        If Not isCanChangeUser Then
            Versions = Versions.Where(Function(Ver) Not Ver.IsHidden).ToList()
        End If

        ' Chooses the first version in list order whose stage is Actual. If no version is Actual,
        ' it chooses the first version in the list. For example, stages [other, Actual, Actual]
        ' pick the second entry, [other, other] picks the first, and an empty list leaves Nothing.
        For Each ver In Versions
            If ver.CurrentLifestage = API.EDocumentVersion.LifeStage.Actual Then
                LastVersion = ver
                Exit For
            Else
                If LastVersion Is Nothing Then
                    LastVersion = ver
                End If
            End If
        Next
        ' CountActiveVersions is set last, after Versions and LastActualVersion are assigned on
        ' the model.
        With DirectCast(Model, Models.EDocumentModel)
            .Versions = Versions
            .LastActualVersion = LastVersion
            .CountActiveVersions = .GetCountActiveVersion
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Загружает кэш моделей в папках
    ''' </summary>
    ''' <param name="UserID">Id пользователя</param>
    Public Sub LoadFolderModelCache(ByVal UserID As Integer)
        ' A nesting level of 0 turns folder caching off. FFolderModelCache then stays Nothing, and
        ' every lookup is guarded by the same setting. Otherwise the whole dictionary is
        ' deserialized from the user's file. A missing file silently gives an empty cache; any
        ' other error is logged and also gives an empty cache.
        If WebServer.CacheSettings.UserScope.NestingLevel = 0 Then
            Return
        End If
        Try
            Dim FileName As String = GetUserScopeFileName(UserID)
            ' FileMode.Open throws FileNotFoundException when no cache has been saved for this
            ' user yet.
            Using fs As New FileStream(FileName, FileMode.Open)
                Dim formatter As New BinaryFormatter()
                FFolderModelCache = DirectCast(formatter.Deserialize(fs), ConcurrentDictionary(Of Integer, Models.FolderContentItemViewModel))
                fs.Close()
            End Using
        Catch ex As IO.FileNotFoundException
            FFolderModelCache = New ConcurrentDictionary(Of Integer, Models.FolderContentItemViewModel)
        Catch ex As Exception
            Log.LogException(ex)
            FFolderModelCache = New ConcurrentDictionary(Of Integer, Models.FolderContentItemViewModel)
        End Try
    End Sub

    ''' <summary>
    ''' Сохраняет к8эш моделей в папках
    ''' </summary>
    ''' <param name="UserID">Id пользователя</param>
    Public Sub SaveFolderModelCache(ByVal UserID As Integer)
        ' Uses the same on/off switch as LoadFolderModelCache. FileMode.Create truncates any
        ' earlier file before writing, and errors are only logged. If serialization fails partway,
        ' the next load logs the error and starts with an empty cache.
        If WebServer.CacheSettings.UserScope.NestingLevel = 0 Then
            Return
        End If
        Try
            Dim FileName As String = GetUserScopeFileName(UserID)
            Using fs As New FileStream(FileName, FileMode.Create)
                Dim formatter As New BinaryFormatter()
                formatter.Serialize(fs, FFolderModelCache)
                fs.Close()
            End Using
        Catch ex As Exception
            Log.LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Возвращает имя файла кэша моделей в папках
    ''' </summary>
    ''' <param name="UserID">Id пользователя</param>
    ''' <returns>Имя файла кэша моделей в папках</returns>
    Private Function GetUserScopeFileName(ByVal UserID As Integer) As String
        ' Needs a live HTTP request, because the path is mapped from the application root. The
        ' directory is created on first use. For example, user 17 maps to
        ' UsersScopes\User17Scope.dat under the mapped users folder.
        Dim UserDir As String = HttpContext.Current.Request.MapPath("~/users/")
        Dim DirName As String = Path.Combine(UserDir, "UsersScopes")
        If Not Directory.Exists(DirName) Then
            Directory.CreateDirectory(DirName)
        End If
        Return String.Format("{0}\User{1}Scope.dat", DirName, UserID)
    End Function

    ''' <summary>
    ''' Возвращает модель папки из кэша моделей в папках
    ''' </summary>
    ''' <param name="FolderID">Id папки</param>
    ''' <param name="FolderModifyDate">Дата последнего изменения папки</param>
    ''' <param name="RequisitesForLoad">Данные какие реквизиты надо заполнять</param>
    ''' <param name="GetDataObject">Функция для получения папки</param>
    ''' <returns>Модель папки</returns>
    Private Function GetFolderContentModelFromCacheOrCreateNew(ByVal FolderID As Integer, ByVal FolderModifyDate As DateTime, ByVal FolderLevel As Integer, ByVal RequisitesForLoad As IEnumerable(Of String), ByVal GetDataObject As Func(Of API.BaseDataObject)) As Models.FolderContentItemViewModel
        Dim FolderModel As Models.FolderContentItemViewModel = Nothing
        Dim CacheHitCount = WebServer.LastUsedAndFavoriteHitCounter
        ' The setting is checked first, so the dictionary is not touched while caching is off. A
        ' hit needs Modified to equal the supplied date exactly. A stale model stays in
        ' FolderModel so the rebuild below can take over its contents. FolderLevel plays no part
        ' in the lookup.
        If WebServer.CacheSettings.UserScope.NestingLevel <> 0 AndAlso FFolderModelCache.TryGetValue(FolderID, FolderModel) Then
            If FolderModel.Modified = FolderModifyDate Then
                CacheHitCount.Increment()
                Return FolderModel
            End If
        End If
        ' A stale entry gives up its Contents and Slice to the rebuilt model, so GetFolderContents
        ' can apply incremental changes instead of reloading everything.
        Dim NewFolderModel As Models.FolderContentItemViewModel = New Models.FolderContentItemViewModel(GetDataObject.Invoke, RequisitesForLoad)
        If FolderModel IsNot Nothing Then
            NewFolderModel.Contents = FolderModel.Contents
            NewFolderModel.Slice = FolderModel.Slice
        End If
        FolderModel = NewFolderModel
        ' FolderLevel Integer.MaxValue never passes this check, so models requested outside
        ' the folder tree are not added. A stale entry stored under this ID is replaced.
        If FFolderModelCache IsNot Nothing AndAlso FolderLevel <= WebServer.CacheSettings.UserScope.NestingLevel Then
            FFolderModelCache(FolderModel.ID) = FolderModel
        End If
        Return FolderModel
    End Function

    ''' <summary>
    ''' Returns the child models of a folder. Requisites are de-duplicated, the folder model is
    ''' taken from the cache or rebuilt, and then its Contents are either refreshed incrementally
    ''' from the folder's content slice or loaded in full. Search folders and folders deeper than
    ''' the nesting level always load in full.
    ''' </summary>
    Public Function GetFolderContents(ByVal Folder As API.Folder, ByVal FolderLevel As Integer,
                                      ByVal Requisites As IEnumerable(Of String), ByVal UseStrictSet As Boolean) _
        As IEnumerable(Of Models.BaseContentItemViewModel)
        Dim ContentType As API.Folder.FolderContentType
        ' ToList materializes the de-duplicated names once, so the lambda and the folder calls all
        ' see the same list.
        Requisites = Requisites.Distinct.ToList
        ' Turns one content row into a model. For a reference record with coloring enabled, it
        ' loads the record's reference view and the record itself to compute the row style. When
        ' the style rules use no requisites, it passes Nothing for the record's requisites. This
        ' adds two reference lookups and a record fetch for each row.
        Dim GetModelFunc As Func(Of DataRow, API.ObjectType, Models.BaseContentItemViewModel) =
            Function(Row As DataRow, ObjType As API.ObjectType) As Models.BaseContentItemViewModel
                Select Case ObjType
                    Case API.ObjectType.EDocument
                        Return New Models.EDocumentContentItemViewModel(Row, Requisites)
                    Case API.ObjectType.Folder
                        If Row(SBRSE.Constants.FolderRequisites.REQ_KIND) <> "C" Then
                            Return New Models.FolderContentItemViewModel(Row, Requisites)
                        Else
                            Return Nothing ' Отсекаем карты поиска
                        End If
                    Case API.ObjectType.Job
                        Return New Models.JobContentItemViewModel(Row, Requisites)
                    Case API.ObjectType.Task
                        Return New Models.TaskContentItemViewModel(Row, Requisites)
                    Case API.ObjectType.ReferenceRecord
                        Dim rr_model As New Models.ReferenceRecordContentItemViewModel(Row, Requisites)
                        If WebSession.Profile.IsColoringRecordsEnabled Then
                            Dim View As API.View = WebSession.Context.References.GetReferenceByID(CInt(Row(SBRSE.Constants.MainSectionRequisites.REQ_VID))).MainView
                            Dim RecordRow = WebSession.Context.References.GetReferenceByID(CInt(Row(SBRSE.Constants.MainSectionRequisites.REQ_VID))).GetRecordByID(CInt(Row(SBRSE.Constants.MainSectionRequisites.REQ_ID)),
                                                                                                                                                        If(View.Grid.Appearance.StyleRulesAffectingRequisites.Any, View.Grid.Appearance.StyleRulesAffectingRequisites, Nothing), API.DataObjectQueryFlags.CheckChangesOnly)
                            rr_model.Styles = View.Grid.Appearance.GetRecordStyle(RecordRow)
                        End If
                        Return rr_model
                End Select
                Return Nothing
            End Function

        Dim FolderModel As Models.FolderContentItemViewModel = Nothing
        ' For example, with a nesting level of 2, a non-search folder at level 2 uses the cache,
        ' while one at level 3 does not. A nesting level of 0 disables caching at every level.
        Dim UseCache As Boolean =
            WebServer.CacheSettings.UserScope.NestingLevel > 0 _
            AndAlso Not Folder.IsSearch _
            AndAlso FolderLevel <= WebServer.CacheSettings.UserScope.NestingLevel

        Dim Changes As Boolean
        Dim ChangedChildren As IEnumerable(Of API.IDataObjectModel)
        Dim NewChildren As IEnumerable(Of API.IDataObjectModel)
        Dim ChangedDeletedChildren As IEnumerable(Of Pair(Of API.ObjectType, Integer))

        ' Runs even when UseCache is False. The lambda returns the folder already in hand, so
        ' building a model never reloads it.
        FolderModel = GetFolderContentModelFromCacheOrCreateNew _
            (Folder.ID, Folder.Modified, FolderLevel, Requisites,
             Function() Folder)

        ' Contents is Nothing on a fresh model that had no stale entry to inherit from, and such a
        ' model takes the full-load branch.
        If UseCache AndAlso FolderModel.Contents IsNot Nothing Then
            ' Limits refreshes to one every 5 seconds. A request 3 seconds after the last update
            ' returns the cached Contents unchanged, while one after 6 seconds computes the
            ' changes.
            If (DateTime.Now - FolderModel.LastContentsUpdateDate).TotalSeconds > 5 Then
                ' Changes go into a copy of the dictionary, which replaces Contents only after
                ' every edit is applied.
                Dim newChilds As New Dictionary(Of Integer, Models.BaseContentItemViewModel) _
                    (FolderModel.Contents)
                Dim slice = Folder.ContentSlice
                Dim oldSlice = FolderModel.Slice
                ChangedChildren = Nothing : ChangedDeletedChildren = Nothing : NewChildren = Nothing
                ' Compares the saved slice with the current one and fills the three out-lists:
                ' new, changed and deleted children. Deletions are applied first, then changed
                ' items overwrite by key, then new items are added.
                Changes = Folder.GetContentChangesSet(oldSlice, slice, API.Folder.FolderContentType.all,
                                                      Requisites, False, GetModelFunc, NewChildren,
                                                      ChangedChildren, ChangedDeletedChildren)
                If Changes Then
                    For Each delChild In ChangedDeletedChildren
                        Dim delChildKey As Integer = Models.FolderContentItemViewModel.GetContentKey _
                                                        (delChild.First, delChild.Second)
                        newChilds.Remove(delChildKey)
                    Next
                    For Each changedChild As Models.BaseContentItemViewModel In ChangedChildren
                        Dim changedChildKey As Integer = Models.FolderContentItemViewModel.GetContentKey _
                                                            (changedChild.Type, changedChild.ID)
                        newChilds(changedChildKey) = changedChild
                    Next
                    For Each newChild As Models.BaseContentItemViewModel In NewChildren
                        Dim newChildKey As Integer = Models.FolderContentItemViewModel.GetContentKey _
                                                        (newChild.Type, newChild.ID)
                        ' Unlike the indexer used for changed items, Add throws ArgumentException
                        ' if a child with the same key is already present.
                        newChilds.Add(newChildKey, newChild)
                    Next
                End If
                ' The timestamp and slice advance even when nothing changed, so the next diff
                ' waits another 5 seconds and starts from this slice.
                FolderModel.Contents = newChilds
                FolderModel.LastContentsUpdateDate = DateTime.Now
                FolderModel.Slice = slice
            End If
        Else
            ' Search folders list their own content type; other folders list everything. The slice
            ' is saved only when caching, because it is used only as the starting point of the
            ' next incremental refresh.
            ContentType = If(Folder.IsSearch, Folder.ContentType, API.Folder.FolderContentType.all)
            If UseCache Then FolderModel.Slice = Folder.ContentSlice
            FolderModel.Contents = New Dictionary(Of Integer, Models.BaseContentItemViewModel)
            For Each Child As API.IDataObjectModel In _
                Folder.Contents(ContentType, Requisites, False, GetModelFunc)
                ' GetModelFunc returns Nothing for rows it skips, so those rows never enter
                ' Contents.
                If Child Is Nothing Then
                    Continue For
                End If
                FolderModel.Contents(Models.FolderContentItemViewModel.GetContentKey(Child.Type, Child.ID)) = _
                    DirectCast(Child, Models.BaseContentItemViewModel)
            Next
        End If

        If UseCache Then
            ' TryUpdate uses the model as both the new value and the comparison value. It never
            ' adds an entry, so a model that GetFolderContentModelFromCacheOrCreateNew did not
            ' store stays out of the cache.
            FFolderModelCache.TryUpdate(FolderModel.ID, FolderModel, FolderModel)
        End If

        ' Refreshes assign a new dictionary instead of editing this one, so the returned view is
        ' not changed by later refreshes.
        Return FolderModel.Contents.Values
    End Function

    ''' <summary>
    ''' Uncached listing of a single content type with optional paging. It uses the same
    ''' row-to-model rules as GetFolderContents, but the lambda returns Object, so the results are
    ''' cast to the base content model.
    ''' </summary>
    Public Function GetFolderContent(ByVal Folder As API.Folder, ByVal ContentType As API.Folder.FolderContentType,
                                     ByVal Requisites As IEnumerable(Of String),
                                     Optional ByVal PageNumber As Integer = 0,
                                     Optional ByVal PageSize As Integer = -1) As IEnumerable(Of Models.BaseContentItemViewModel)
        Dim GetModelFunc =
            Function(Row As DataRow, ObjType As API.ObjectType) As Object
                Select Case ObjType
                    Case API.ObjectType.EDocument
                        Return New Models.EDocumentContentItemViewModel(Row, Requisites)
                    Case API.ObjectType.Folder
                        If Row(SBRSE.Constants.FolderRequisites.REQ_KIND) <> "C" Then
                            Return New Models.FolderContentItemViewModel(Row, Requisites)
                        Else
                            Return Nothing ' Отсекаем карты поиска
                        End If
                    Case API.ObjectType.Job
                        Return New Models.JobContentItemViewModel(Row, Requisites)
                    Case API.ObjectType.Task
                        Return New Models.TaskContentItemViewModel(Row, Requisites)
                    Case API.ObjectType.ReferenceRecord
                        Dim rr_model As New Models.ReferenceRecordContentItemViewModel(Row, Requisites)
                        If WebSession.Profile.IsColoringRecordsEnabled Then
                            Dim View As API.View = WebSession.Context.References.GetReferenceByID(CInt(Row(SBRSE.Constants.MainSectionRequisites.REQ_VID))).MainView
                            Dim RecordRow = WebSession.Context.References.GetReferenceByID(CInt(Row(SBRSE.Constants.MainSectionRequisites.REQ_VID))).GetRecordByID(CInt(Row(SBRSE.Constants.MainSectionRequisites.REQ_ID)),
                                                                                                                                                        If(View.Grid.Appearance.StyleRulesAffectingRequisites.Any, View.Grid.Appearance.StyleRulesAffectingRequisites, Nothing), API.DataObjectQueryFlags.CheckChangesOnly)
                            rr_model.Styles = View.Grid.Appearance.GetRecordStyle(RecordRow)
                        End If
                        Return rr_model
                End Select
                Return Nothing
            End Function
        ' A PageSize of 0 or less returns every item without paging; pages are numbered from 0.
        Dim Items = Folder.Contents(ContentType, Requisites, False, GetModelFunc).Cast(Of Models.BaseContentItemViewModel)
        ' For example, PageNumber 2 with PageSize 20 skips 40 items and returns items 41 to 60.
        Return If(PageSize > 0, Items.Skip(PageNumber * PageSize).Take(PageSize), Items)
    End Function

    ''' <summary>
    ''' Same as GetFolderContent, but it runs over a content query chain. Reference records here are
    ''' never styled.
    ''' </summary>
    Public Function GetContent(ByVal ContentQuery As API.ContentQueryChain,
                                     ByVal Requisites As IEnumerable(Of String),
                                     Optional ByVal PageNumber As Integer = 0,
                                     Optional ByVal PageSize As Integer = -1) As IEnumerable(Of Models.BaseContentItemViewModel)
        Dim GetModelFunc =
            Function(Row As DataRow, ObjType As API.ObjectType) As Object
                Select Case ObjType
                    Case API.ObjectType.EDocument
                        Return New Models.EDocumentContentItemViewModel(Row, Requisites)
                    Case API.ObjectType.Folder
                        If Row(SBRSE.Constants.FolderRequisites.REQ_KIND) <> "C" Then
                            Return New Models.FolderContentItemViewModel(Row, Requisites)
                        Else
                            Return Nothing ' Отсекаем карты поиска
                        End If
                    Case API.ObjectType.Job
                        Return New Models.JobContentItemViewModel(Row, Requisites)
                    Case API.ObjectType.Task
                        Return New Models.TaskContentItemViewModel(Row, Requisites)
                    Case API.ObjectType.ReferenceRecord
                        Return New Models.ReferenceRecordContentItemViewModel(Row, Requisites)
                End Select
                Return Nothing
            End Function
        ' With a positive PageSize, paging is done by the query's own SelectModelsPage instead of
        ' Skip and Take; otherwise every model is selected.
        If PageSize > 0 Then
            Return ContentQuery.SelectModelsPage(PageNumber, PageSize, GetModelFunc, Requisites).Cast(Of Models.BaseContentItemViewModel)
        Else
            Return ContentQuery.SelectModels(GetModelFunc, Requisites).Cast(Of Models.BaseContentItemViewModel)
        End If
    End Function

End Class
