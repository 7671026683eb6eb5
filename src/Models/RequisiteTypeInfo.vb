' Assembly-internal description of a requisite: its type, reference name, pick values with
' matching captions, and a read-only flag.
Namespace Models
Friend Class RequisiteTypeInfo

    Public Name As String
    Public Type As String
    Public ReferenceName As String
    Public PickValues As List(Of String)
    Public PickCaptions As List(Of String)
    Public IsReadOnly As Boolean
End Class
End Namespace
