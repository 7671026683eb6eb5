Namespace Diagnostics
Public Enum ProfilingOperationParam

  ''' <summary>
  ''' Later members count up from 0 by position; add new parameters at the end to keep existing
  ''' codes.
  ''' </summary>
  ppObjectID = 0

  ppObjectType

  ppName

  ppContentType

  ppRecordCount

  ppReferenceType

  ppRouteType

  ppRouteName

  ppAccessType

  ppAttachmentCount

  ppBlockCount

  ppPerformersCount

  ppCardType

  ppEDocKind

  ppVersionCount

  ppSize

  ppFolderType

  ppOperationType

  ppModifiedObjectCount

  ppSubstitutedCount

  ppSignatureCount

  ppDialogType

  ppHyperLinkCount

  ppNodeCount

  ppMainTaskIDs

  ppSourceType

  ppTargerType

  ppExceptionExists

  ppNextDateProcessing

  ppAttemptCount

  ppBlockID

  ppBlockIteration

  ppBlockType

  ppBaseBlockType

  ppReferenceHierarchy

  ppRouteCode

  ppEDocVersionNumber

  ' Names of the log columns for slots above: the object's kind, its ID, the version and the
  ' operation.
  problDocKindPassport = ppObjectType
  problDocOID = ppObjectID
  problOperationParam25 = ppEDocVersionNumber
  problOperationParam45 = ppOperationType
End Enum
End Namespace
