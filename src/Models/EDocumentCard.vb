' Holds a string-keyed dictionary of requisite models, which starts empty with each instance.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management

Namespace Models

    Public Class EDocumentCard

        Public Requisites As New Dictionary(Of String, Requisite)

        Public Sub New(ByVal Doc As EDocument)

        End Sub

    End Class

End Namespace
