' Combines the standard and external help systems. Links for an object ID come from both, and when
' neither has any, the "DefaultContext" object ID is tried.
Imports TelreLor.Foundation.Patterns
Imports System.Collections.Generic

Public Class HelpSystemHelper

    Public Shared ReadOnly Property IsAvailable() As Boolean
        Get
            Return Singleton(Of StandardHelpSystem).Instance.IsAvailable OrElse Singleton(Of ExternalHelpSystem).Instance.IsAvailable
        End Get
    End Property

    Public Shared Function GetLinks(ByVal ObjectID As String) As Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String) = GetLinksByObjectID(ObjectID)
        If result IsNot Nothing Then
            Return result
        End If

        ' An available StandardHelpSystem always returns one link, so this fallback is reached
        ' only when it is unavailable and the external system has nothing for the ID.
        result = GetLinksByObjectID("DefaultContext")
        If result IsNot Nothing Then
            Return result
        End If

        Return Nothing
    End Function

    Private Shared Function GetLinksByObjectID(ByVal ObjectID As String) As Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String) = Singleton(Of StandardHelpSystem).Instance.GetLinksByObjectID(ObjectID)

        Dim extResult = Singleton(Of ExternalHelpSystem).Instance.GetLinksByObjectID(ObjectID)
        If extResult IsNot Nothing Then
            If result Is Nothing Then
                Return extResult
            End If

            ' External links are added into the standard dictionary, and for the same URL key the
            ' external caption replaces the standard one.
            For Each kv As KeyValuePair(Of String, String) In extResult
                result(kv.Key) = kv.Value
            Next
        End If

        Return result
    End Function

End Class
