' Node of a user or group tree with text, ID, a group flag, child nodes and an optional
' AdditionalInformation hint.
Imports TelreLor.WebAccess.API

Namespace Models
    Public Class UserListItem
        Public text As String
        Public id As String
        Public isGroup As Boolean
        Public hasChildren As Boolean
        Public children As List(Of UserListItem)
        Public expanded As Boolean
        Public hint As AdditionalInformation = Nothing

        ''' <summary>
        ''' Creates an empty child list in a collapsed, childless state. The three-argument
        ''' constructor chains here, so children is set after either constructor.
        ''' </summary>
        Public Sub New()
            children = New List(Of UserListItem)()
            expanded = False
            hasChildren = False
        End Sub

        Public Sub New(ByVal aText As String, ByVal aID As String, ByVal aIsGroup As Boolean)
            Me.New()
            Me.text = aText
            Me.id = aID
            Me.isGroup = aIsGroup
        End Sub

    End Class
End Namespace
