' Carries two strings, an HTML fragment and initialization script, with no behavior.
Imports TelreLor.WebAccess.API

Namespace Models
    Public Class DynamicControl
        Public html As String
        Public initJs As String
    End Class

End Namespace
