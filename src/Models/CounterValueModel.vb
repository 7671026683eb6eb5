' Copies a diagnostics counter's name and its value at construction into plain fields, so later
' counter changes are not reflected.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.API.Diagnostics

Namespace Models
    Public Class CounterValueModel

        Public Name As String
        Public Value As Double


        Public Sub New(ByVal Counter As Counter)
            Name = Counter.Name
            Value = Counter.Value
        End Sub

    End Class
End Namespace
