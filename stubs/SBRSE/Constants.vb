' Stand-in for the constants of the maker's SBRSE platform library: the names of the requisites
' (the columns of the rows that the API layer hands to the models, and the requisites that the
' server stand-in stores) and of the standard references. The values are this project's own.
Namespace SBRSE.Constants

    Public Class MainSectionRequisites
        Public Const REQ_ID As String = "ID"
        Public Const REQ_VID As String = "VID"
        Public Const REQ_STATE As String = "State"
        Public Const REQ_STATE_ACTIVE As String = "A"
    End Class

    Public Class EDMSEntityRequisites
        Public Const REQ_STATUS As String = "UserMark"
    End Class

    Public Class EDocumentRequisites
        Public Const REQ_NAME As String = "Name"
        Public Const REQ_CREATED As String = "Created"
        Public Const REQ_MODIFIED As String = "Modified"
        Public Const REQ_AUTHOR As String = "Author"
        Public Const REQ_ENCODE_TYPE As String = "EncodeType"
        Public Const REQ_SESSION_KEY_PLUGIN_NAME As String = "PluginName"
        Public Const REQ_SESSION_KEY_PLUGIN_VERSION As String = "PluginVersion"
        Public Const REQ_USER_OBJECT_ACCESS_RIGHTS_CODE As String = "Rights"
        Public Const REQ_HAS_BOUND_DOCUMENTS As String = "HasBoundDocuments"
        Public Const REQ_EDITOR As String = "Editor"
        Public Const REQ_EXTRACTOR As String = "Extractor"
        Public Const REQ_EXTRACT_DATE As String = "ExtractDate"
        Public Const REQ_SIGN_TYPE As String = "SignType"
        Public Const REQ_KIND As String = "Kind"
        Public Const REQ_LIFE_STAGE_NAME As String = "LifeStageName"
    End Class

    Public Class FolderRequisites
        Public Const REQ_NAME As String = "Name"
        Public Const REQ_CREATED As String = "Created"
        Public Const REQ_MODIFIED As String = "Modified"
        Public Const REQ_AUTHOR As String = "Author"
        Public Const REQ_KIND As String = "ContentKind"
        Public Const REQ_FOLDER_TYPE As String = "FolderType"
        Public Const REQ_HAS_SUBFOLDERS As String = "HasSubFolders"
        Public Const REQ_SHOW_UNREAD As String = "ShowUnread"
        Public Const REQ_SHOW_COVER_ONLY As String = "ShowCoverOnly"
        Public Const REQ_MANAGED_FOLDER_ID As String = "ManagedFolderID"
        Public Const REQ_USER_OBJECT_ACCESS_RIGHTS_CODE As String = "Rights"
        Public Const REQ_UNREAD_JOB_COUNT As String = "UnreadJobCount"
    End Class

    Public Class ReferenceRequisites
        Public Const REQ_NAME As String = "Name"
        Public Const REQ_CODE As String = "Code"
        Public Const REQ_CREATED As String = "Created"
        Public Const REQ_MODIFIED As String = "Modified"
        Public Const REQ_AUTHOR As String = "Author"
    End Class

    Public Class CustomWorkRequisites
        Public Const REQ_SUBJECT As String = "Subject"
        Public Const REQ_START_DATE As String = "StartDate"
        Public Const REQ_MODIFIED As String = "Modified"
        Public Const REQ_AUTHOR As String = "Author"
        Public Const REQ_TASK_STATE As String = "State"
        Public Const REQ_HAS_INITIATOR_RIGHTS As String = "HasInitiatorRights"
        Public Const REQ_HAS_PERFORMER_RIGHTS As String = "HasPerformerRights"
        Public Const REQ_JOB_SUBJECT As String = "JobSubject"
        Public Const REQ_JOB_READED As String = "Readed"
        Public Const REQ_JOB_HAS_ACTIVE_SUBTASKS As String = "HasActiveSubtasks"
        Public Const REQ_ENCODE_TYPE As String = "EncodeType"
        Public Const REQ_SESSION_KEY_PLUGIN_NAME As String = "PluginName"
        Public Const REQ_SESSION_KEY_PLUGIN_VERSION As String = "PluginVersion"
        Public Const REQ_STANDARD_ROUTE As String = "StandardRoute"

        Public Class Jobs
            Public Const REQ_START_DATE As String = "JobStartDate"
            Public Const REQ_MODIFIED As String = "JobModified"
            Public Const REQ_JOB_STATE As String = "JobState"
            Public Const REQ_JOB_KIND As String = "JobKind"
        End Class
    End Class

    Public Class ComponentTokenRequisites
        Public Const REQ_COMPONENT_ID As String = "ComponentID"
        Public Const REQ_COMPONENT_TYPE As String = "ComponentType"
        Public Const REQ_NAME As String = "Name"
        Public Const REQ_REFERENCE_NAME As String = "ReferenceName"
        Public Const REQ_EXTRA_PARAMS As String = "ExtraParams"
    End Class

    Public Class Miscellaneous
        Public Const YES_VALUE As String = "Y"
    End Class

    Public Class UsersReference
        Public Const REFERENCE_NAME As String = "Users"
    End Class

    Public Class UserGroupsReference
        Public Const REFERENCE_NAME As String = "UserGroups"
        Public Const REQ_PARENT_GROUP As String = "ParentGroup"
    End Class

    Public Class StandardRoutesReference
        Public Const REFERENCE_NAME As String = "StandardRoutes"
        Public Const REQ_IS_SCHEME_CORRECT As String = "IsSchemeCorrect"
    End Class

    Public Class DocumentKindsReference
        Public Const REFERENCE_NAME As String = "DocumentKinds"
    End Class

    Public Class DocumentCardTypesReference
        Public Const REFERENCE_NAME As String = "DocumentCardTypes"
        Public Const REQ_NAME As String = "Name"
    End Class

    Public Class DocumentEditorsReference
        Public Const REFERENCE_NAME As String = "DocumentEditors"
    End Class

    Public Class DocumentTemplatesReference
        Public Const REFERENCE_NAME As String = "DocumentTemplates"
    End Class

End Namespace
