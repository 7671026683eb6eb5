' Node of a tree list with text, ID, code, kind, CSS class, data and an integer path. The node
' holds its children directly in a list that every instance creates empty.
Imports TelreLor.WebAccess.API

Namespace Models
    Public Class TreeListItemModel
        Public text As String
        Public id As String
        Public code As String
        Public hasChildren As Boolean
        Public children As New List(Of TreeListItemModel)
        Public expanded As Boolean = False
        Public kind As String = String.Empty
        Public path As New List(Of Integer)
        Public classAttribute As String = String.Empty
        Public data As String


        Public Sub New()
            ' hasChildren is independent of the children list, so adding nodes does not change it.
            ' It must be set separately.
            hasChildren = False
        End Sub

        Public Sub New(ByVal ItemText As String, ByVal ItemID As String)
            Me.New()
            Me.text = ItemText
            Me.id = ItemID
        End Sub


    End Class
End Namespace
