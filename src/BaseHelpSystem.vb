' Base for help systems that map an object ID to links. Each concrete system passes itself as T,
' and Context reads the session context on every access, throwing InvalidContextException when
' there is none.
Imports TelreLor.WebAccess.API
Imports TelreLor.Foundation.Patterns
Imports System.Collections.Generic

Public MustInherit Class BaseHelpSystem(Of T As Singleton(Of T)) : Inherits Singleton(Of T)

#Region "Publics"

    Public MustOverride ReadOnly Property IsAvailable() As Boolean
    Public MustOverride Function GetLinksByObjectID(ByVal ObjectID As String) As Dictionary(Of String, String)

#End Region


#Region "Protected Members"

    ''' <summary>
    ''' Keyed by language, then object ID, then URL, with the caption as the value.
    ''' </summary>
    Protected FLinksCache As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))

    Protected ReadOnly Property Context() As Context
        Get
            Dim Ctx = WebSession.Context
            If Ctx Is Nothing Then
                Throw New InvalidContextException()
            End If
            Return Ctx
        End Get
    End Property

#End Region

End Class
