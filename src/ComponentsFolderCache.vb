''' <summary>
''' Builds a cache of entries keyed by ID for a components folder and the child folders whose
''' content type is Components or CurrentCategory, on a task the constructor starts. Items waits for
''' that task, so callers see the finished dictionary. Each folder entry registers itself in the
''' shared dictionary before visiting child folders, so a folder reached twice reuses its first
''' entry and a loop in the folder graph ends. Components become entries only in their folder's
''' Contents, keeping reference details when they are references. An exception while building is
''' logged, leaving whatever folders were added by then.
''' </summary>
Public Class ComponentsFolderCache

    Dim FInitializationTask As Task

    Private FItems As Dictionary(Of Integer, ComponentsFolderCacheEntry)
    Public ReadOnly Property Items As Dictionary(Of Integer, ComponentsFolderCacheEntry)
        Get
            FInitializationTask.Wait()
            Return FItems
        End Get
    End Property

    Public Sub New(ComponentsFolder As API.Folder)

        'Make it asynchronous
        FInitializationTask = New Task(Sub() FillItems(ComponentsFolder))


        FInitializationTask.Start()

    End Sub

    Private Sub FillItems(ComponentsFolder As API.Folder)
        FItems = New Dictionary(Of Integer, ComponentsFolderCacheEntry)
        Try
            FItems.Item(ComponentsFolder.ID) = New ComponentsFolderCacheEntry(ComponentsFolder, FItems)
        Catch ex As Exception
            Log.LogException(ex)
        End Try
    End Sub


End Class

Public Class ComponentsFolderCacheEntry

    Public Type As API.ObjectType = 0
    Public ComponentType As API.ComponentType

    Public ID As Integer
    Public Name As String
    Public Contents As Dictionary(Of Integer, ComponentsFolderCacheEntry)

    ' Reference component specific properties

    Public Reference As API.Reference
    Public ReferenceView As String

    Public Sub New(Folder As API.Folder, ByRef ProcessedFolders As Dictionary(Of Integer, ComponentsFolderCacheEntry))
        ID = Folder.ID
        Name = Folder.Name
        ProcessedFolders(ID) = Me

        Contents = New Dictionary(Of Integer, ComponentsFolderCacheEntry)

        'Folders
        For Each Child As API.Folder In Folder.Contents(, {SBRSE.Constants.FolderRequisites.REQ_NAME}, , API.SortCriteria.Name)
            If Child.ContentType = API.Folder.FolderContentType.Components OrElse Child.ContentType = API.Folder.FolderContentType.CurrentCategory Then
                If ProcessedFolders.ContainsKey(Child.ID) Then
                    Contents(Child.ID) = ProcessedFolders(Child.ID)
                Else
                    Contents(Child.ID) = New ComponentsFolderCacheEntry(Child, ProcessedFolders)
                End If
            End If
        Next

        'Custom components
        For Each Child As API.ComponentToken In Folder.Contents(API.Folder.FolderContentType.Components, {SBRSE.Constants.MainSectionRequisites.REQ_ID,
                                                                                                           SBRSE.Constants.ComponentTokenRequisites.REQ_COMPONENT_ID,
                                                                                                           SBRSE.Constants.ComponentTokenRequisites.REQ_COMPONENT_TYPE,
                                                                                                           SBRSE.Constants.ComponentTokenRequisites.REQ_NAME,
                                                                                                           SBRSE.Constants.ComponentTokenRequisites.REQ_REFERENCE_NAME,
                                                                                                           SBRSE.Constants.ComponentTokenRequisites.REQ_EXTRA_PARAMS})
            Contents(Child.ID) = New ComponentsFolderCacheEntry(Child)
        Next
    End Sub

    Public Sub New(ComponentToken As API.ComponentToken)
        Type = API.ObjectType.ComponentToken
        ID = ComponentToken.ID
        Name = ComponentToken.Name
        ComponentType = ComponentToken.ComponentType

        Select Case ComponentType
            Case API.ComponentType.Reference
                With ComponentToken
                    Me.Reference = .Reference
                    ReferenceView = .ReferenceView
                End With
        End Select

    End Sub


End Class
