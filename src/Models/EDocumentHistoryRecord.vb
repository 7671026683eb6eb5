' Turns one history entry into display strings, each HTML-encoded through the current request's
' server utility, so construction needs an active HTTP request.
Imports TelreLor.WebAccess.API
Imports System.Web
Namespace Models
Public Class EDocumentHistoryRecord

    Public [Date] As String
    Public Action As String
    Public Author As String
    Public VersionNumber As String
    Public HostName As String

    ''' <summary>
    ''' Detail is encoded like the other fields but is protected, so it is not part of the public
    ''' field set.
    ''' </summary>
    Protected Detail As String

    Private Function HTMLEncode(ByVal S As String) As String
        Return HttpContext.Current.Server.HtmlEncode(S)
    End Function

    Public Sub New(ByVal Record As EDocumentHistoryEntry)
        Me.Date = Me.HTMLEncode(Record.ActionDate.ToString())
        Me.Action = Me.HTMLEncode(Record.ActionText)
        Me.Author = Me.HTMLEncode(Record.User.Name)
        Me.VersionNumber = Me.HTMLEncode(Record.VersionNumber.ToString())
        Me.Detail = Me.HTMLEncode(Record.Detail)
        Me.HostName = Me.HTMLEncode(Record.HostName)
    End Sub

End Class
End Namespace
