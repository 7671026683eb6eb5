' Holds a code and name pair, set through the two-argument constructor or directly.
Namespace Models
Public Class Reference

    Public Code As String
    Public Name As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal aCode As String, ByVal aName As String)
        Me.Code = aCode
        Me.Name = aName
    End Sub

End Class
End Namespace
