' Reads and writes per-user flags that decide whether folders are shown in the content area for
' each folder content type, falling back to a global flag. Each content type maps to a user
' setting name and a global one ending in "ForAll". Values are stored as "Y" or "N" through
' SBConfiguration: user values under the current user's code and the global value under "dbo".
Imports ContextAPI = TelreLor.WebAccess.API

Namespace Settings

Public Class ShowFoldersInContentAreaSettings

    ''' <summary>
    ''' The private constructor leaves the shared members as the only way in.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetGlobalSettingValue(ByVal FolderContentType As ContextAPI.Folder.FolderContentType) As Boolean
        Dim STypeName As String = GetGlobalSettingNameByFolderType(FolderContentType)
        ' Any value other than exactly "Y", including empty or lowercase "y", reads as False.
        Return String.Equals(ContextAPI.Application.SBConfiguration(STypeName, "dbo", True), "Y")
    End Function

    Public Shared Sub SetCurrentSettingValue(ByVal FolderContentType As ContextAPI.Folder.FolderContentType, ByRef UserContext As ContextAPI.Context, ByVal NeedToShow As Boolean)
        Dim STypeName As String = GetUserSettingNameByFolderType(FolderContentType)
        Dim SValue As String = Nothing
        If NeedToShow Then
            SValue = "Y"
        Else
            SValue = "N"
        End If
        ' Writes always store "Y" or "N", so once set, the user value overrides the global one.
        UserContext.SBConfiguration(STypeName, UserContext.CurrentUser.Code, True) = SValue
    End Sub

    Public Shared Function GetCurrentSettingValue(ByVal FolderContentType As ContextAPI.Folder.FolderContentType, ByRef UserContext As ContextAPI.Context) As Boolean
        Dim STypeName As String = GetUserSettingNameByFolderType(FolderContentType)
        Dim SValue As String = UserContext.SBConfiguration(STypeName, UserContext.CurrentUser.Code, True)
        ' An empty or missing user value means the user never chose, so the global setting
        ' decides.
        If String.IsNullOrEmpty(SValue) Then
            Return GetGlobalSettingValue(FolderContentType)
        Else
            Return String.Equals(SValue, "Y")
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for a content type not listed; the function declares no return type, so it
    ''' returns Object.
    ''' </summary>
    Public Shared Function GetUserSettingNameByFolderType(ByVal FolderContentType As ContextAPI.Folder.FolderContentType)
        Dim Result As String = Nothing
        Select Case (FolderContentType)
            Case ContextAPI.Folder.FolderContentType.All
                Result = "ShowFoldersInContentAreaOfAnyObjectFolders"
            Case ContextAPI.Folder.FolderContentType.Components
                Result = "ShowFoldersInContentAreaOfComponentFolders"
            Case ContextAPI.Folder.FolderContentType.Documents
                Result = "ShowFoldersInContentAreaOfDocumentFolders"
            Case ContextAPI.Folder.FolderContentType.Jobs
                Result = "ShowFoldersInContentAreaOfJobFolders"
            Case ContextAPI.Folder.FolderContentType.Tasks
                Result = "ShowFoldersInContentAreaOfTaskFolders"
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Mirrors the user-name mapping with the "ForAll" suffix; any other type again gives Nothing.
    ''' </summary>
    Public Shared Function GetGlobalSettingNameByFolderType(ByVal FolderContentType As ContextAPI.Folder.FolderContentType)
        Dim Result As String = Nothing
        Select Case (FolderContentType)
            Case ContextAPI.Folder.FolderContentType.All
                Result = "ShowFoldersInContentAreaOfAnyObjectFoldersForAll"
            Case ContextAPI.Folder.FolderContentType.Components
                Result = "ShowFoldersInContentAreaOfComponentFoldersForAll"
            Case ContextAPI.Folder.FolderContentType.Documents
                Result = "ShowFoldersInContentAreaOfDocumentFoldersForAll"
            Case ContextAPI.Folder.FolderContentType.Jobs
                Result = "ShowFoldersInContentAreaOfJobFoldersForAll"
            Case ContextAPI.Folder.FolderContentType.Tasks
                Result = "ShowFoldersInContentAreaOfTaskFoldersForAll"
        End Select
        Return Result
    End Function
End Class

End Namespace
