' Builds version view models for a document, newest first by text modification time, from the full
' document model supplied by the session's model factory. RealCount keeps the total, while mobile
' clients with ShowAllVersions False get only the first three.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management

Namespace Models
Public Class EDocumentVersionListViewModel
    Private Const MAX_ROWS As Integer = 3
    Public Versions As EDocumentVersionViewModel()
    Public RealCount As Integer

    Public Sub New(ByVal EDoc As EDocument, Optional ByVal ShowAllVersions As Boolean = True)
        ' DirectCast throws InvalidCastException if the factory returns anything other than an
        ' EDocumentModel.
        Dim EDocModel = DirectCast(WebSession.ModelFactory.GetObjectModel(EDoc, ModelType.Full, Nothing), EDocumentModel)

        Dim SortedVersions = EDocModel.Versions.OrderByDescending(Function(Ver) Ver.LastModifiedText).ToList()
        RealCount = SortedVersions.Count
        Dim TmpVersions As New List(Of EDocumentVersionViewModel)
        Dim i = 0
        For Each Ver In SortedVersions
            TmpVersions.Add(New EDocumentVersionViewModel(EDocModel, Ver))
            i = i + 1
            ' For example, five versions on mobile with ShowAllVersions False stop after the third
            ' add, giving three Versions and a RealCount of five.
            If Utils.IsMobile() AndAlso Not ShowAllVersions AndAlso (i >= MAX_ROWS) Then
                Exit For
            End If
        Next
        Versions = TmpVersions.ToArray()

    End Sub

End Class

End Namespace
