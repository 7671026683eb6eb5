' Stand-in for TelreLor.Foundation.Collections.Pair, part of the maker's general library TelreLor.Foundation, which
' can't be had: an immutable, serializable pair of two values.
Namespace TelreLor.Foundation.Collections

    <Serializable>
    Public Class Pair(Of T1, T2)

        Public ReadOnly Property First As T1
        Public ReadOnly Property Second As T2

        Public Sub New(First As T1, Second As T2)
            Me.First = First
            Me.Second = Second
        End Sub

    End Class

End Namespace
