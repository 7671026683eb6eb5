' Holds hint data for a list item: captioned requisite entries with optional links, an image
' string, and action/icon pairs.
Namespace Models
    Public Class AdditionalInformation
        Public Requisites As New List(Of RequisiteInfo)
        Public Image As String
        ''' <summary>
        ''' Unlike Requisites, this list starts as Nothing until a caller assigns one.
        ''' </summary>
        Public Actions As List(Of ActionInfo)

        Public Structure ActionInfo
            Public Action As String
            Public Icon As String
        End Structure

        Public Structure RequisiteInfo
            Public Caption As String
            Public Text As String
            Public Href As String
        End Structure

    End Class
End Namespace
