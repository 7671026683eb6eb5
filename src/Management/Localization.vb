' Applies the session's culture to the thread and looks up localized strings, with a visible
' fallback when a lookup fails.
Imports TelreLor.WebAccess.Settings

Namespace Management
  Public Class Localization

    ''' <summary>
    ''' Without a session context or culture, the thread keeps its current cultures.
    ''' </summary>
    Public Shared Sub InitCulture()
      If WebSession.Context IsNot Nothing Then
        If WebSession.Context.CurrentCultureInfo IsNot Nothing Then
          Threading.Thread.CurrentThread.CurrentCulture = WebSession.Context.CurrentCultureInfo
          Threading.Thread.CurrentThread.CurrentUICulture = WebSession.Context.CurrentCultureInfo
        End If
      End If
    End Sub

    ''' <summary>
    ''' A leading "!" returns the rest of the code verbatim. Otherwise the lookup uses the session's
    ''' localization source, or the default settings when there is no session, and then tries
    ''' Extension.Current if the result is empty. Empty results or exceptions give the fallback,
    ''' e.g. "TITLE (en-US)", or "TITLE (neutral)" under the invariant culture, whose name is empty.
    ''' </summary>
    Public Shared Function GetResourceString(ByVal StringCode As String) As String
      Dim stringValue As String = Nothing
      Dim cultureName = System.Threading.Thread.CurrentThread.CurrentCulture.ToString
      Dim fallbackValue As String
      If cultureName = "" Then
        fallbackValue = StringCode + " (neutral)"
      Else
        fallbackValue = StringCode + " (" + cultureName + ")"
      End If
      If String.IsNullOrEmpty(StringCode) Then
        Return fallbackValue
      End If

      If StringCode.Chars(0) = "!"c Then
        stringValue = StringCode.Substring(1)
      Else
        Try
          If WebSession.Context IsNot Nothing Then
            stringValue = Extension.LocalizationSource.GetLocalizationString(StringCode, Nothing)
          Else
            stringValue = Settings.Extension.DefaultSettings.GetLocalizationString(StringCode, Nothing)
          End If
          If WebSession.Context IsNot Nothing AndAlso
             String.IsNullOrEmpty(stringValue) = True Then
            stringValue = Extension.Current.GetLocalizationString(StringCode, Nothing)
          End If
          If String.IsNullOrEmpty(stringValue) Then
            stringValue = fallbackValue
          End If
        Catch
          stringValue = fallbackValue
        End Try
      End If
      Return stringValue
    End Function

    Public Shared Function GetSiteResourceString(ByVal StringCode As String) As String
      Return GetResourceString(StringCode)
    End Function
  End Class
End Namespace
