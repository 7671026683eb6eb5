' Builds a single help link for each object ID on a web help server, from the HelpServerName and
' SystemVersion configuration values. Both values are read once per instance and cached; without
' either one the system is unavailable and returns Nothing.
Imports TelreLor.Foundation.Utilities
Imports System.Collections.Generic
Imports System.Text
Imports System.Web

Public Class StandardHelpSystem : Inherits BaseHelpSystem(Of StandardHelpSystem)

#Region "Statics"

    Private FWebHelpServer As String = Nothing
    Private FSystemVersion As String = Nothing

    Protected ReadOnly Property WebHelpServer() As String
        Get
            If FWebHelpServer Is Nothing Then
                ' Worked out in a local and stored once complete, so a concurrent first caller
                ' never reads it half done.
                Dim Server As String = Context.SBConfiguration("HelpServerName", "", True)

                If Not String.IsNullOrEmpty(Server) Then
                    Server = Server.TrimEnd("/"c)

                    If Not Server.Contains("://") Then
                        Server = String.Format("http://{0}", Server)
                    End If
                End If
                FWebHelpServer = Server
            End If

            Return FWebHelpServer
        End Get
    End Property

    Protected ReadOnly Property SystemVersion() As String
        Get
            If FSystemVersion Is Nothing Then
                Dim Version As String = Context.SBConfiguration("SystemVersion", "", True)

                ' Three-part versions are cut to two, so 7.10.3 becomes 7.10, and any other number
                ' of parts is kept as it is.
                Dim Items As String() = Version.Split("."c)
                If Items.Length = 3 Then
                    Version = String.Format("{0}.{1}", Items(0), Items(1))
                End If
                FSystemVersion = Version
            End If

            Return FSystemVersion
        End Get
    End Property

#End Region

#Region "BaseHelpSystem Realization"

    Public Overrides ReadOnly Property IsAvailable() As Boolean
        Get
            If String.IsNullOrEmpty(WebHelpServer) OrElse String.IsNullOrEmpty(SystemVersion) Then
                Return False
            End If

            Return True
        End Get
    End Property


    Public Overloads Overrides Function GetLinksByObjectID(ByVal ObjectID As String) As Dictionary(Of String, String)
        If Not IsAvailable Then
            Return Nothing
        End If

        Dim Links As New Dictionary(Of String, String)
        Dim LanguageCode As String = Context.CurrentCultureInfo.TwoLetterISOLanguageName
        Dim rand As New Random
        ' The token is a two-digit lowercase hex prefix from a random number between 1 and 254 (10
        ' gives 0a), followed by the lowercase hex Crc32.Calculate value of the prefix plus the
        ' object ID in UTF-8. The same ID therefore gets a different token on each call.
        Dim Prefix As String = rand.Next(1, 255).ToString("x2").ToLower()
        Dim Token As String = String.Format("{0}{1}", Prefix, Crc32.Calculate(Prefix & ObjectID, Encoding.UTF8).ToString("x2").ToLower())

        ' The key is the URL server/version/language/ with the URL-encoded object ID as the topic.
        ' The caption is the localized USER_MENU_HELP_ITEM text, given the HTML-encoded system
        ' name.
        Links.Add(String.Format("{0}/{1}/{2}/?kind=web&topic={3}&token={4}", WebHelpServer, SystemVersion, LanguageCode, HttpUtility.UrlEncode(ObjectID, Encoding.UTF8), Token), WebSession.L("USER_MENU_HELP_ITEM", HttpUtility.HtmlEncode(WebSession.Context.SBConfiguration("MB_ASystemName", "", True))))

        Return Links
    End Function

#End Region

End Class
