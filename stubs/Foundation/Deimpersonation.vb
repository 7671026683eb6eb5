' Stand-in for TelreLor.Foundation.Security.Deimpersonation, part of the maker's general library TelreLor.Foundation,
' which can't be had. On Windows it makes the code of a Using block run as the process identity instead of the
' impersonated user and brings the impersonation back on Dispose. Nothing impersonates here (the site runs under
' Mono as its own process user), so there is nothing to leave or bring back: a plain stand-in whose Using block runs
' as the process identity as it is.
Namespace TelreLor.Foundation.Security

    Public NotInheritable Class Deimpersonation
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
