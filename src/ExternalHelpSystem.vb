' Loads help links from a reference named in the ExternalHelpSystemSettings configuration value
' and serves them by object ID in the current language. The value is split on '#' into the names
' of the reference, the object-ID requisite, the caption requisite and the URL requisite, and the
' last two have defaults. The first GetLinksByObjectID call makes LoadLinks read the records once
' per configured language into FLinksCache, which is never refreshed afterwards. The settings
' string is likewise read only once per instance.
Imports TelreLor.WebAccess.API
Imports TelreLor.Foundation.Patterns
Imports SC = SBRSE.Constants
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Web

Public Class ExternalHelpSystem : Inherits BaseHelpSystem(Of ExternalHelpSystem)

#Region "Statics"

    Private FSyncLockObject As New Object
    Private FLinksLoaded As Boolean = False

    ''' <summary>
    ''' Both are cached on the instance and never cleared, so a later configuration change is not
    ''' seen.
    ''' </summary>
    Private FSettings As String = Nothing
    Private FSettingsSplitted As String() = Nothing

    Private ReadOnly Property Settings() As String
        Get
            If FSettings Is Nothing Then
                Dim settings_ As String = Context.SBConfiguration("ExternalHelpSystemSettings", "", True)

                ' An empty setting becomes "#", which splits into two parts, so index 1 used by
                ' ObjectIDRequisiteName still exists.
                If String.IsNullOrEmpty(settings_) Then
                    FSettings = "#"
                Else
                    FSettings = settings_
                End If
            End If

            Return FSettings
        End Get
    End Property

    Private ReadOnly Property SettingsSplitted() As String()
        Get
            If FSettingsSplitted Is Nothing Then
                FSettingsSplitted = Settings.Split("#"c)
            End If

            Return FSettingsSplitted
        End Get
    End Property

    Private ReadOnly Property ReferenceName() As String
        Get
            ' Not cached. Each call checks that the reference exists and that the current user can
            ' view it, returning "" otherwise, which makes IsAvailable depend on the user.
            Dim referenceName_ As String = SettingsSplitted(0)

            If Context.References.IsReferenceExist(referenceName_) AndAlso Context.References(referenceName_).CanView Then
                Return referenceName_
            Else
                Return ""
            End If
        End Get
    End Property

    Private ReadOnly Property ObjectIDRequisiteName() As String
        Get
            Return SettingsSplitted(1)
        End Get
    End Property

    Private ReadOnly Property CaptionRequisiteName() As String
        Get
            ' Parts 2 and 3 are optional: a setting of only "Ref#Id" uses the standard name
            ' requisite for captions and LongString for URLs.
            Return If(SettingsSplitted.Length > 2, SettingsSplitted(2), SC.ReferenceRequisites.REQ_NAME)
        End Get
    End Property

    Private ReadOnly Property URLRequisiteName() As String
        Get
            Return If(SettingsSplitted.Length > 3, SettingsSplitted(3), "LongString")
        End Get
    End Property

#End Region

#Region "BaseHelpSystem Realization"

    Public Overrides ReadOnly Property IsAvailable() As Boolean
        Get
            Return Not String.IsNullOrEmpty(ReferenceName)
        End Get
    End Property


    ''' <summary>
    ''' LoadLinks must run first, because it creates FLinksCache. The current culture's two-letter
    ''' name selects the language. A copy is returned, so changes a caller makes leave the cache
    ''' untouched, and an unknown object ID gives Nothing.
    ''' </summary>
    Public Overloads Overrides Function GetLinksByObjectID(ByVal ObjectID As String) As Dictionary(Of String, String)
        LoadLinks()

        Dim langName As String = Context.CurrentCultureInfo.TwoLetterISOLanguageName
        If FLinksCache(langName).ContainsKey(ObjectID) Then
            Return FLinksCache(langName)(ObjectID).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
        End If

        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' The cache is built once for all configured languages under a double-checked lock and is
    ''' never rebuilt. FLinksLoaded is set only once it is complete, so no reader sees it half
    ''' built.
    ''' </summary>
    Private Sub LoadLinks()
        If Threading.Volatile.Read(FLinksLoaded) Then
            Return
        End If

        SyncLock FSyncLockObject
            If FLinksLoaded Then
                Return
            End If

            FLinksCache = New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))

            For Each lang In Application.Settings.Languages
                ' Languages are keyed by their two-letter name, so en-US gives en. Two configured
                ' cultures with the same two-letter name share one entry, which the later one
                ' replaces and refills.
                Dim langName As String = CultureInfo.CreateSpecificCulture(lang.Key).TwoLetterISOLanguageName
                FLinksCache(langName) = New Dictionary(Of String, Dictionary(Of String, String))
                FillLinksCache(langName)
            Next
            Threading.Volatile.Write(FLinksLoaded, True)
        End SyncLock
    End Sub

    Private Sub FillLinksCache(ByVal Language As String)
        If Not String.IsNullOrEmpty(ReferenceName) Then
            Dim reference_ = Context.References(ReferenceName)
            ' Without the object-ID requisite, this language's dictionary stays empty and every
            ' lookup in it gives Nothing.
            If reference_ IsNot Nothing AndAlso reference_.RequisitesDescriptions(ObjectIDRequisiteName) IsNot Nothing Then
                Dim objectID As String
                Dim url As String
                Dim urlRequisite As Requisite
                Dim caption As String
                Dim captionRequisite As Requisite
                For Each record_ In reference_.GetAllRecords({ObjectIDRequisiteName, CaptionRequisiteName, URLRequisiteName}, "", SortDirection.Ascending, 0, Integer.MaxValue, Nothing, "", Nothing)
                    objectID = CStr(record_.Requisites(ObjectIDRequisiteName).Value)
                    urlRequisite = record_.Requisites(URLRequisiteName)
                    ' Records without a URL value are skipped, so an object ID appears only if at
                    ' least one of its records has a URL.
                    If urlRequisite IsNot Nothing AndAlso Not urlRequisite.IsNull AndAlso Not String.IsNullOrEmpty(urlRequisite.DisplayValue) Then
                        url = urlRequisite.DisplayValue
                        captionRequisite = record_.Requisites(CaptionRequisiteName)
                        ' Captions are HTML-encoded here. A missing caption requisite gives the
                        ' localized EMPTY_CAPTION text instead.
                        caption = If(captionRequisite Is Nothing, WebSession.L("EMPTY_CAPTION"), HttpUtility.HtmlEncode(captionRequisite.DisplayValue))

                        If Not FLinksCache(Language).ContainsKey(objectID) Then
                            FLinksCache(Language)(objectID) = New Dictionary(Of String, String)
                        End If

                        ' Several records for one object ID collect under their URLs, and a
                        ' repeated URL keeps the caption of the last record read.
                        FLinksCache(Language)(objectID)(url) = caption
                    End If
                Next
            End If
        End If
    End Sub
    
End Class
