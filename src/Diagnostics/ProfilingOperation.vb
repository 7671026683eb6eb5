' Lists the operations that can be profiled, grouped by the object acted on: electronic documents,
' the explorer, folders, references, the task tree, work items and custom tasks.
Namespace Diagnostics
Public Enum ProfilingOperation
  ''' <summary>
  ''' Only poUnknown has an explicit value, and each later member is the previous one plus one, so
  ''' poWebEDocumentCreate is 2; inserting a member shifts every value after it.
  ''' </summary>
  poUnknown = 0

  poWebEDocumentChangeVersionState

  poWebEDocumentCreate

  poWebEDocumentOpenCard

  poWebEDocumentOpenVersion

  poWebEDocumentPreview

  poWebEDocumentSaveCard

  poWebEDocumentSaveVersion

  poWebEDocumentShowAccessRightsDialog

  poWebEDocumentSignVersion

  poWebEDocumentVerifySignatures

  poWebExplorerExecuteSearch

  poWebExplorerOpen

  poWebFolderCreate

  poWebFolderGetContent

  poWebFolderModifyContent

  poWebFolderOpenCard

  poWebFolderSave

  poWebFolderShowAccessRightsDialog

  poWebReferenceCreate

  poWebReferenceDelete

  poWebReferenceOpen

  poWebReferenceOpenCard

  poWebReferenceSave

  poWebTaskTreeBuild

  poWebWorkAccept

  poWebWorkCreate

  poWebWorkOpen

  poWebWorkPerform

  poWebWorkSave

  poWebWorkSign

  poWebWorkStart

  poWebCustTaskOpenVersion

  poOpenCustomWorkVersionSources

  poWebCustTaskSaveVersion

  poWebCustTaskShowCard

  poWebCustTaskRoute

  poWebCustTaskMakePerform

  poWebCustTaskOperation

  poWebCustTaskSaveCard

  poWebCustTaskSignVersion

  poWebCustTaskChangeVersionState

  poWebCustTaskCreate

End Enum
End Namespace
