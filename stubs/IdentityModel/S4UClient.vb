' Stands in for Microsoft.IdentityModel.WindowsTokenService.S4UClient of Windows Identity Foundation 3.5, the client
' of the claims to Windows token service, as WebSession.LoginByUpn calls it. That service and any Windows account
' do not exist here, so UpnLogon finds no account for the name: it returns Nothing, and the claims Login of
' WebSession turns that into LoginException.
Imports System.Security.Principal

Namespace Microsoft.IdentityModel.WindowsTokenService

    Public NotInheritable Class S4UClient

        Private Sub New()
        End Sub

        ''' <summary>The Windows identity of the user principal name; Nothing, as no account is found.</summary>
        Public Shared Function UpnLogon(ByVal Upn As String) As WindowsIdentity
            Return Nothing
        End Function

    End Class

End Namespace
