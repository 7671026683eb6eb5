Namespace MsOfficeIntegrationLibrary

    ''' <summary>
    ''' Handles the export and import of documents for Microsoft Office files.
    ''' </summary>
    Public Class MsOfficeIntegrationLibrary

        Public Sub DocumentExportHandler(Sender As Object, Args As API.EDocumentEventArgs)
        End Sub

        Public Sub DocumentImportHandler(Sender As Object, Args As API.EDocumentEventArgs)
        End Sub

    End Class

End Namespace
