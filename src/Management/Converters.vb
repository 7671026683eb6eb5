' Maps single-letter kind codes, work states and access rights to folder content types and
' localized labels.
Imports TelreLor.WebAccess.API

Namespace Management
  Public Class Converters

    ''' <summary>
    ''' Matching ignores case, so "t" and "T" both give TaskComponent. Any other code, including an
    ''' empty one, means all components.
    ''' </summary>
    Public Shared Function KindCodeToSBRSEContentKind(ByVal KindCode As String) As Folder.FolderContentType
      Select Case KindCode.ToUpper
        Case "E" : Return Folder.FolderContentType.DocComponent
        Case "T" : Return Folder.FolderContentType.TaskComponent
        Case "J" : Return Folder.FolderContentType.JobComponent
        Case "A" : Return Folder.FolderContentType.TemplateComponent
        Case Else : Return Folder.FolderContentType.AllComponents
      End Select
    End Function

    ''' <summary>
    ''' States without a case give an empty string instead of a label.
    ''' </summary>
    Public Shared Function WorkStateToLocString(ByVal State As CustomWork.WorkState) As String
      Select Case State
        Case CustomWork.WorkState.Aborted
          Return WebSession.L("WORK_STATE_ABORTED")
        Case CustomWork.WorkState.Continued
          Return WebSession.L("WORK_STATE_CONTINUED")
        Case CustomWork.WorkState.Controlled
          Return WebSession.L("WORK_STATE_CONTROLLED")
        Case CustomWork.WorkState.Done
          Return WebSession.L("WORK_STATE_DONE")
        Case CustomWork.WorkState.Init
          Return WebSession.L("WORK_STATE_INIT")
        Case CustomWork.WorkState.Running
          Return WebSession.L("WORK_STATE_RUNNING")
        Case Else
          Return String.Empty
      End Select
    End Function

    ''' <summary>
    ''' Labels come straight from Localization.GetResourceString, and an unlisted right returns
    ''' Nothing. The ByRef value is only read.
    ''' </summary>
    Public Shared Function RightTypeToString(ByRef value As AccessRights) As String
      Select Case value
        Case AccessRights.rtChange : Return Localization.GetResourceString("RIGHT_CHANGE")
        Case AccessRights.rtNull : Return Localization.GetResourceString("RIGHT_EMPTY")
        Case AccessRights.rtFull : Return Localization.GetResourceString("RIGHT_FULL")
        Case AccessRights.rtDeny : Return Localization.GetResourceString("RIGHT_NOACCESS")
        Case AccessRights.rtView : Return Localization.GetResourceString("RIGHT_VIEW")
        Case Else : Return Nothing
      End Select
    End Function
  End Class
End Namespace
