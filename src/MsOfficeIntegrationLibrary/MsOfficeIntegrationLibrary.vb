Imports System.IO

Namespace MsOfficeIntegrationLibrary

    ''' <summary>
    ''' Handles the export and import of documents for Microsoft Office files.
    ''' </summary>
    Public Class MsOfficeIntegrationLibrary

        ''' <summary>The extensions of the files that Microsoft Office opens.</summary>
        Private Shared ReadOnly FOfficeExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "doc", "docx", "docm", "dot", "dotx", "dotm", "xls", "xlsx", "xlsm", "xlsb", "xlt", "xltx", "xltm",
            "ppt", "pptx", "pptm", "pps", "ppsx", "pot", "potx", "vsd", "vsdx"}

        ''' <summary>
        ''' An Office file opens the way it was exported: read-only for viewing, writable for
        ''' editing. Serves both the Before and the After event.
        ''' </summary>
        Public Sub DocumentExportHandler(Sender As Object, Args As API.EDocumentEventArgs)
            ApplyMode(Args)
        End Sub

        ''' <summary>An Office file imported into a version was edited, so it stays writable.</summary>
        Public Sub DocumentImportHandler(Sender As Object, Args As API.EDocumentEventArgs)
            ApplyMode(Args)
        End Sub

        ''' <summary>Sets the read-only attribute of an existing Office file (known by its name) from the mode.</summary>
        Private Shared Sub ApplyMode(Args As API.EDocumentEventArgs)
            If Not FOfficeExtensions.Contains(Path.GetExtension(Args.FileName).TrimStart("."c)) OrElse Not File.Exists(Args.FileName) Then Return
            Dim Attributes = File.GetAttributes(Args.FileName)
            If Args.Mode = API.EDocument.ExportMode.View Then
                File.SetAttributes(Args.FileName, Attributes Or FileAttributes.ReadOnly)
            Else
                File.SetAttributes(Args.FileName, Attributes And Not FileAttributes.ReadOnly)
            End If
        End Sub

    End Class

End Namespace
