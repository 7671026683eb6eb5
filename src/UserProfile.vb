' Exposes one user's preferences as typed properties over an API.UserProfile, whose Settings
' indexer stores every value as a string under a named key. Getters parse through GetInteger,
' GetBoolean or GetString and fall back to a default when the value is missing or does not parse.
' Setters write straight back through Settings. Per-reference settings are written under an exact
' key built by JoinKey, while most of their getters read through GetKey, which falls back to less
' specific keys. Recently opened objects are kept in an in-memory cache per object type, loaded
' lazily from JSON, and are written back only when SyncLastObjectsToDb is called.
Imports System.Linq
Imports TelreLor.WebAccess.API

Public Class UserProfile

#Region "Enums"
    ''' <summary>
    ''' GetDeviceID returns only Desktop, MobilePhone or Tablet; All is not produced by any code in
    ''' this class.
    ''' </summary>
    Private Enum DeviceID
        All = -1
        Desktop = 1
        MobilePhone = 2
        Tablet = 4
    End Enum

    Public Enum DefaultListActionMode
        Preview = 0
        Card = 1
        AgentEdit = 2
        AgentRead = 3
    End Enum
#End Region

    ''' <summary>
    ''' The underlying profile that owns all stored settings; every property here reads and writes
    ''' through it, and the constructor sets it before anything else.
    ''' </summary>
    Private FSysUserProfile As API.UserProfile
    ''' <summary>
    ''' Declared without a type, so the field is an Object; its "0" is the same filter ID that
    ''' SetAutoFilterName writes under.
    ''' </summary>
    Public AutoFilterID = "0"
    ''' <summary>
    ''' The cache of last-opened links per object type, filled on first access by LastOpenedObjects
    ''' and flushed by SyncLastObjectsToDb; lists here are edited in place and are not persisted on
    ''' their own.
    ''' </summary>
    Private FLastObjectsDictByType As Dictionary(Of ObjectType, List(Of Models.Link))
    Private FLastObjectsSyncTimer As Timers.Timer

    Public Property IntervalCheckNewJobs() As Integer
        Get
            ' Falls back to 10 when the entry is absent or is not an integer, for example "abc".
            Return GetInteger("Explorer_NewJobsCheckInterval", 10)
        End Get
        Set(ByVal value As Integer)
            FSysUserProfile.Settings("Explorer_NewJobsCheckInterval", True) = value
        End Set
    End Property

    Public Property IsDisplayNewJobsAlert() As Boolean
        Get
            Return GetBoolean("Explorer_DisplayNewJobsAlert", True)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Explorer_DisplayNewJobsAlert", True) = value
        End Set
    End Property

    ''' <summary>
    ''' Being the Default property, it is reachable as profile(name, view); it uses the exact
    ''' JoinKey key for both read and write, so there is no fallback to a less specific key.
    ''' </summary>
    Default Public Property ShowArchiveData(ReferenceName As String, ReferenceView As String) As Boolean
        Get
            Return GetBoolean(JoinKey("Reference_ShowArchiveData", ReferenceName, ReferenceView), False)
        End Get
        Set(value As Boolean)
            FSysUserProfile.Settings(JoinKey("Reference_ShowArchiveData", ReferenceName, ReferenceView)) = value
        End Set
    End Property


    ''' <summary>
    ''' The three flags are checked in a fixed order, so Card wins over Preview and Preview wins
    ''' over AgentEdit. AgentRead is returned only when all three are False. On a device that is not
    ''' a desktop, IsPreviewEnabled always reads True, so this getter yields only Card or Preview
    ''' there.
    ''' </summary>
    Public Property DefaultListAction() As DefaultListActionMode
        Get
            If OpenCardByDefault Then
                Return DefaultListActionMode.Card
            ElseIf IsPreviewEnabled Then
                Return DefaultListActionMode.Preview
            ElseIf OpenDocForEditByDefault Then
                Return DefaultListActionMode.AgentEdit
            Else
                Return DefaultListActionMode.AgentRead
            End If
        End Get
        Set(ByVal value As DefaultListActionMode)
            ' Each flag is set True only for its own mode and False otherwise, so AgentRead clears
            ' all three. The IsPreviewEnabled setter does nothing off desktop, leaving that stored
            ' flag unchanged there.
            IsPreviewEnabled = (value = DefaultListActionMode.Preview)
            OpenDocForEditByDefault = (value = DefaultListActionMode.AgentEdit)
            OpenCardByDefault = (value = DefaultListActionMode.Card)
        End Set
    End Property

    Public Property IsPreviewEnabled() As Boolean
        Get
            ' Off desktop, preview is forced on regardless of the stored value; on desktop it
            ' defaults to False.
            Return Not GetDeviceID() = DeviceID.Desktop OrElse GetBoolean("Explorer_EnablePreview", False)
        End Get
        Set(ByVal value As Boolean)
            If Not GetDeviceID() = DeviceID.Desktop Then Exit Property
            FSysUserProfile.Settings("Explorer_EnablePreview") = value
        End Set
    End Property

    Public Property IsColoringRecordsEnabled() As Boolean
        Get
            ' The configuration value decides whether the user may choose. "Enabled" and
            ' "Disabled" force the result and delete any stored user choice. Any other value lets
            ' the user setting decide, with a default of True only for "UserDefaultEnabled". The
            ' comparisons ignore case.
            Dim ConfigurationKey As String = Application.SBConfiguration("ReferenceStyleMode")
            If ConfigurationKey.Equals("Enabled", StringComparison.InvariantCultureIgnoreCase) Then
                If Not String.IsNullOrEmpty(FSysUserProfile.Settings("Explorer_EnableColoringRecords")) Then
                    FSysUserProfile.RemoveParam("Explorer_EnableColoringRecords")
                End If
                Return True
            ElseIf ConfigurationKey.Equals("Disabled", StringComparison.InvariantCultureIgnoreCase) Then
                If Not String.IsNullOrEmpty(FSysUserProfile.Settings("Explorer_EnableColoringRecords")) Then
                    FSysUserProfile.RemoveParam("Explorer_EnableColoringRecords")
                End If
                Return False
            Else
                ' For example, with "UserDefaultEnabled" and nothing stored the result is True;
                ' with any other unrecognised value it is False.
                Return GetBoolean("Explorer_EnableColoringRecords", ConfigurationKey.Equals("UserDefaultEnabled", StringComparison.InvariantCultureIgnoreCase))
            End If
        End Get
        Set(ByVal Value As Boolean)
            FSysUserProfile.Settings("Explorer_EnableColoringRecords") = Value
        End Set
    End Property

    Public Property OpenCardByDefault() As Boolean
        Get
            Return GetBoolean("Explorer_OpenCardByDefault", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Explorer_OpenCardByDefault") = value
        End Set
    End Property

    Public Property IsFullscreenPreviewEnabled() As Boolean
        Get
            Return GetBoolean("Explorer_EnableFullscreenPreview", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Explorer_EnableFullscreenPreview") = value
        End Set
    End Property

    Public Property OpenDocForEditByDefault() As Boolean
        Get
            Return GetBoolean("Explorer_OpenDocForEditByDefault", True)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Explorer_OpenDocForEditByDefault") = value
        End Set
    End Property

    Public Property LastDocumentKindIDUsed() As Integer
        Get
            Return GetInteger("Document_LastEDocKindUsedID", 0)
        End Get
        Set(ByVal value As Integer)
            FSysUserProfile.Settings("Document_LastEDocKindUsedID", True) = value
        End Set
    End Property

    Public Property LastDocumentCardTypeIDUsed() As Integer
        Get
            Return GetInteger("Document_LastCardTypeUsedID", 0)
        End Get
        Set(ByVal value As Integer)
            FSysUserProfile.Settings("Document_LastCardTypeUsedID", True) = value
        End Set
    End Property

    Public Property LastDocumentEditorIDUsed() As Integer
        Get
            Return GetInteger("Document_LastEditorUsedID", 0)
        End Get
        Set(ByVal value As Integer)
            FSysUserProfile.Settings("Document_LastEditorUsedID", True) = value
        End Set
    End Property

    Public Property LastDocumentTemplateUsed() As String
        Get
            Return GetString("Document_LastTemplateUsed", "")
        End Get
        Set(ByVal value As String)
            FSysUserProfile.Settings("Document_LastTemplateUsed", True) = value
        End Set
    End Property

    Public Property LastDocumentTemplateIDUsed() As Integer
        Get
            Return GetInteger("Document_LastTemplateUsedID", 0)
        End Get
        Set(ByVal value As Integer)
            FSysUserProfile.Settings("Document_LastTemplateUsedID", True) = value
        End Set
    End Property

    Public Property ImportDocumentWithUnlock() As Boolean
        Get
            Return GetBoolean("Document_ImportWithUnlock", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Document_ImportWithUnlock") = value
        End Set
    End Property

    Public Property ImportDocumentIntoNewVersion() As Boolean
        Get
            Return GetBoolean("Document_ImportIntoNewVersion", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Document_ImportIntoNewVersion") = value
        End Set
    End Property

    Public Property ExportDocumentWithLock() As Boolean
        Get
            Return GetBoolean("Document_ExportWithLock", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Document_ExportWithLock") = value
        End Set
    End Property

    Public Property IntoStructuredDocument() As Boolean
        Get
            Return GetBoolean("Document_ExportInExtendedFormat", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Document_ExportInExtendedFormat") = value
        End Set
    End Property

    ''' <summary>
    ''' Context narrows the sort to one place. The getter tries the context-specific key,
    ''' "Explorer_DefaultSort_&lt;type&gt;_&lt;context&gt;", and falls back to the explorer-wide one
    ''' when that key is empty. The setter writes only the key that matches the Context it was
    ''' given.
    ''' </summary>
    Public Property DefaultSort(ContentType As Folder.FolderContentType, Context As String) As String
        Get
            Dim KeyForExplorer = String.Concat("Explorer_DefaultSort_", ContentType.ToString())
            If String.IsNullOrEmpty(Context) Then
                Return GetString(KeyForExplorer, "")
            Else
                Dim KeyForFolder = String.Concat("Explorer_DefaultSort_", ContentType.ToString(), "_", Context)
                Dim LastValue = GetString(KeyForFolder, "")
                If String.IsNullOrEmpty(LastValue) Then
                    Return GetString(KeyForExplorer, "")
                Else
                    Return LastValue
                End If
            End If
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(Context) Then
                FSysUserProfile.Settings(String.Concat("Explorer_DefaultSort_", ContentType.ToString()), True) = value
            Else
                FSysUserProfile.Settings(String.Concat("Explorer_DefaultSort_", ContentType.ToString(), "_", Context), True) = value
            End If
        End Set
    End Property

    Public ReadOnly Property LastRunComponents As IEnumerable(Of String)
        Get
            ' The JSON is deserialised on each call, so the caller receives a new list;
            ' AddLastRunComponent relies on this being a List.
            Return Management.Utils.FromJSON(Of List(Of String))(GetString("Explorer_LastRunComponents", "[]"))
        End Get
    End Property

    ''' <summary>
    ''' On first use for a type, the stored JSON is loaded into the cache. The cached list itself is
    ''' returned, so later AddLastObject calls show up in it.
    ''' </summary>
    Public ReadOnly Property LastOpenedObjects(ObjectType As ObjectType) As IEnumerable(Of Models.Link)
        Get
            If Not FLastObjectsDictByType.ContainsKey(ObjectType) Then
                ' The key is built the same way SyncLastObjectsToDb builds it, so a list saved
                ' there is found here.
                FLastObjectsDictByType(ObjectType) = Management.Utils.FromJSON(Of List(Of Models.Link))(GetString("Explorer_LastOpened_" & ObjectType, "[]"))
            End If
            Return FLastObjectsDictByType(ObjectType)
        End Get
    End Property

    Public Property LastExtensionName() As String
        Get
            Return GetString("Explorer_LastExtension", "")
        End Get
        Set(ByVal value As String)
            FSysUserProfile.Settings("Explorer_LastExtension", True) = value
        End Set
    End Property

    Public Property LastOurFirmUsedID() As Integer
        Get
            Return GetInteger("Reference_LastOurFirmUsedID", 0)
        End Get
        Set(ByVal value As Integer)
            FSysUserProfile.Settings("Reference_LastOurFirmUsedID", True) = value
        End Set
    End Property

    Public Property LastThemeName() As String
        Get
            Return GetString("Explorer_LastTheme", "")
        End Get
        Set(ByVal value As String)
            FSysUserProfile.Settings("Explorer_LastTheme") = value
        End Set
    End Property

    Public Property LastThemeType() As String
        Get
            ' With nothing stored, the theme type reads as "light".
            Return GetString("Explorer_LastThemeType", "light")
        End Get
        Set(ByVal value As String)
            FSysUserProfile.Settings("Explorer_LastThemeType") = value
        End Set
    End Property

    Public Property CustomTheme() As Dictionary(Of String, Object)
        Get
            ' Each get deserialises a fresh dictionary, so changes to it take effect only after it
            ' is assigned back through the setter.
            Return Management.Utils.FromJSON(Of Dictionary(Of String, Object))(GetString("Explorer_CustomTheme", "{}"))
        End Get
        Set(ByVal value As Dictionary(Of String, Object))
            FSysUserProfile.Settings("Explorer_CustomTheme") = Management.Utils.ToJSON(value)
        End Set
    End Property

    Public Property PreviewScale() As String
        Get
            ' The default is Nothing, so an absent or empty entry reads as Nothing rather than an
            ' empty string.
            Return GetString("Explorer_PreviewScale", Nothing)
        End Get
        Set(ByVal value As String)
            FSysUserProfile.Settings("Explorer_PreviewScale") = value
        End Set
    End Property

    Public ReadOnly Property Language() As String
        Get
            Return FSysUserProfile.Language
        End Get
    End Property

    Public Property NewLanguage As String
        Get
            Return FSysUserProfile.NewLanguage
        End Get
        Set(value As String)
            FSysUserProfile.NewLanguage = value
        End Set
    End Property

    Public Property SideBarWidth() As Integer
        Get
            Return GetInteger("Explorer_SideBarWidth", 330)
        End Get
        Set(value As Integer)
            ' Clamps the width to the range 1 to 2000 before storing; for example, 0 is stored as
            ' 1 and 2500 as 2000.
            If (value < 1) Then
                value = 1
            ElseIf (value > 2000) Then
                value = 2000
            End If
            FSysUserProfile.Settings("Explorer_SideBarWidth") = value
        End Set
    End Property

#Region "References user profile"

    ''' <summary>
    ''' For this property and the ones that follow, reads go through GetKey and writes go through
    ''' JoinKey. For example, DefaultReferencePageSize("Docs", "Main") stores under
    ''' "Reference_RecordsPerPage_Docs_Main". A read looks for that key, then
    ''' "Reference_RecordsPerPage_Docs", then the bare prefix, and returns 50 when none exists.
    ''' </summary>
    Public Property DefaultReferenceSort(Optional ReferenceName As String = "", Optional ReferenceView As String = "", Optional Context As String = "") As String
        Get
            Return GetString(GetKey("Reference_SortColumn", ReferenceName, ReferenceView, Context), "")
        End Get
        Set(ByVal value As String)
            FSysUserProfile.Settings(JoinKey("Reference_SortColumn", ReferenceName, ReferenceView, Context)) = value
        End Set
    End Property

    Public Property DefaultReferencePageSize(Optional ReferenceName As String = "", Optional ReferenceView As String = "", Optional Context As String = "") As Integer
        Get
            Return GetInteger(GetKey("Reference_RecordsPerPage", ReferenceName, ReferenceView, Context), 50)
        End Get
        Set(value As Integer)
            FSysUserProfile.Settings(JoinKey("Reference_RecordsPerPage", ReferenceName, ReferenceView, Context)) = value
        End Set
    End Property

    Public Property IsReferenceFilterEnabled(Optional ReferenceName As String = "", Optional ReferenceView As String = "", Optional Context As String = "") As Boolean
        Get
            Return GetBoolean(GetKey("Reference_EnableFilter", ReferenceName, ReferenceView, Context), True)
        End Get
        Set(value As Boolean)
            FSysUserProfile.Settings(JoinKey("Reference_EnableFilter", ReferenceName, ReferenceView, Context)) = value
        End Set
    End Property

    Public Property ReferenceUserFilters(ReferenceName As String) As Dictionary(Of String, String)
        Get
            Return Management.Utils.FromJSON(Of Dictionary(Of String, String))(GetString(GetKey("Reference_UserFilters", ReferenceName), "{}"))
        End Get
        Set(value As Dictionary(Of String, String))
            FSysUserProfile.Settings(JoinKey("Reference_UserFilters", ReferenceName)) = Management.Utils.ToJSON(value)
        End Set
    End Property

    ''' <summary>
    ''' The default is the string "-1", which the filter expression, display value and column filter
    ''' accessors treat as "no filter": they return empty results and ignore writes.
    ''' </summary>
    Public Property ReferenceDefaultFilterID(ReferenceName As String) As Object
        Get
            Return GetString(GetKey("Reference_DefaultFilterId", ReferenceName), "-1")
        End Get
        Set(value As Object)
            FSysUserProfile.Settings(JoinKey("Reference_DefaultFilterId", ReferenceName)) = value
        End Set
    End Property

    Public Property ReferenceColumnsAutoWidth(ReferenceName As String, Optional ReferenceView As String = "", Optional Context As String = "") As Boolean
        Get
            Return GetBoolean(GetKey("Reference_ColumnsAutoWidth", ReferenceName, ReferenceView, Context), False)
        End Get
        Set(value As Boolean)
            FSysUserProfile.Settings(JoinKey("Reference_ColumnsAutoWidth", ReferenceName, ReferenceView, Context)) = value
        End Set
    End Property

    ''' <summary>
    ''' Keys are ordered by their integer value, not as text, so keys "0", "2" and "10" give 10
    ''' where a text sort would give "2". Every key must convert with CInt. With no keys,
    ''' LastOrDefault yields Nothing and the function returns -1. The string result is converted
    ''' implicitly to Integer on return.
    ''' </summary>
    Public Function GetMaxUserFilterID(ReferenceCode As String) As Integer
        Dim MaxUserFilterID = ReferenceUserFilters(ReferenceCode).Keys.OrderBy(Function(ID) CInt(ID)).LastOrDefault()
        If Not String.IsNullOrEmpty(MaxUserFilterID) Then
            Return MaxUserFilterID
        End If
        Return -1
    End Function

    ''' <summary>
    ''' FilterID "-1" returns "" and makes the setter do nothing. Any other ID is stored under
    ''' Reference_Filter_&lt;reference&gt;_&lt;id&gt;.
    ''' </summary>
    Public Property ReferenceFilterExpression(ReferenceName As String, Optional FilterID As String = "0") As String
        Get
            If Not FilterID = "-1" Then Return GetString(GetKey("Reference_Filter", ReferenceName, FilterID), "")
            Return ""
        End Get
        Set(value As String)
            If Not FilterID = "-1" Then
                FSysUserProfile.Settings(JoinKey("Reference_Filter", ReferenceName, FilterID)) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The key is resolved with GetKey, so the entry removed is the most specific one that exists;
    ''' when no longer key exists, that is the bare prefix.
    ''' </summary>
    Public Sub RemoveReferenceFilterExpression(ReferenceName As String, Optional FilterID As String = "0")
        If Not FilterID = "-1" Then
            FSysUserProfile.RemoveParam(GetKey("Reference_Filter", ReferenceName, FilterID))
        End If
    End Sub

    Public Property ReferenceFilterDisplayValue(ReferenceName As String, Optional FilterID As String = "0") As String
        Get
            If Not FilterID = "-1" Then Return GetString(GetKey("Reference_DisplayFilter", ReferenceName, FilterID), "")
            Return ""
        End Get
        Set(value As String)
            If Not FilterID = "-1" Then
                FSysUserProfile.Settings(JoinKey("Reference_DisplayFilter", ReferenceName, FilterID)) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This one has no "-1" guard. Like the method above, it removes whichever key GetKey resolves
    ''' to.
    ''' </summary>
    Public Sub RemoveReferenceFilterDisplayValue(ReferenceName As String, Optional FilterID As String = "0")
        FSysUserProfile.RemoveParam(GetKey("Reference_DisplayFilter", ReferenceName, FilterID))
    End Sub

    Public Property ReferenceColumnsFilterValuesAsJSON(ReferenceName As String, Optional FilterID As String = "0") As String
        Get
            ' The default is "{}", so callers always get parseable JSON even when nothing is
            ' stored.
            If Not FilterID = "-1" Then Return GetString(GetKey("Reference_ColumnFilters", ReferenceName, FilterID), "{}")
            Return "{}"
        End Get
        Set(value As String)
            If Not FilterID = "-1" Then
                FSysUserProfile.Settings(JoinKey("Reference_ColumnFilters", ReferenceName, FilterID)) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Removes all three exact per-filter entries built with JoinKey, then drops the filter's name
    ''' from the reference's user filter list, which is persisted again.
    ''' </summary>
    Public Sub ReferenceFilterRemove(ReferenceCode As String, FilterID As String)
        Dim FilterKey = JoinKey("Reference_ColumnFilters", ReferenceCode, FilterID)
        FSysUserProfile.RemoveParam(FilterKey)
        FilterKey = JoinKey("Reference_Filter", ReferenceCode, FilterID)
        FSysUserProfile.RemoveParam(FilterKey)
        FilterKey = JoinKey("Reference_DisplayFilter", ReferenceCode, FilterID)
        FSysUserProfile.RemoveParam(FilterKey)
        RemoveUserFilter(ReferenceCode, FilterID)
    End Sub

    ''' <summary>
    ''' ReferenceUserFilters returns a freshly deserialised dictionary, so the change must be
    ''' written back through the setter to be kept. When the ID already exists, nothing is written
    ''' and False is returned.
    ''' </summary>
    Public Function AddNewUserFilter(ReferenceName As String, FilterID As String, FilterName As String) As Boolean
        Dim UserFilters = ReferenceUserFilters(ReferenceName)
        If Not UserFilters.ContainsKey(FilterID) Then
            UserFilters.Add(FilterID, FilterName)
            ReferenceUserFilters(ReferenceName) = UserFilters
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removing an ID that is not present still rewrites the stored JSON unchanged.
    ''' </summary>
    Private Sub RemoveUserFilter(ReferenceName As String, FilterID As String)
        Dim UserFilters = ReferenceUserFilters(ReferenceName)
        UserFilters.Remove(FilterID)
        ReferenceUserFilters(ReferenceName) = UserFilters
    End Sub

    ''' <summary>
    ''' Slot "0" is added or overwritten, so calling this again replaces the name rather than adding
    ''' an entry.
    ''' </summary>
    Public Sub SetAutoFilterName(ReferenceName As String, FilterName As String)
        Dim UserFilters = ReferenceUserFilters(ReferenceName)
        UserFilters("0") = FilterName
        ReferenceUserFilters(ReferenceName) = UserFilters
    End Sub

    ''' <summary>
    ''' Widths for all columns of one reference view are stored together as a single JSON object
    ''' mapping column name to width. The getter returns -1 when ColumnName is empty or has no
    ''' stored width.
    ''' </summary>
    Public Property ReferenceColumnWidth(ColumnName As String, Optional ReferenceName As String = "", Optional ReferenceView As String = "", Optional Context As String = "") As Integer
        Get
            If Not String.IsNullOrEmpty(ColumnName) Then
                Dim WidthInfo = Management.Utils.FromJSON(Of Dictionary(Of String, Integer))(GetString(GetKey("Reference_ColumnsWidth", ReferenceName, ReferenceView, Context), "{}"))
                If WidthInfo IsNot Nothing AndAlso WidthInfo.ContainsKey(ColumnName) Then Return WidthInfo(ColumnName)
            End If
            Return -1
        End Get
        Set(value As Integer)
            ' The setter merges into the dictionary at the exact JoinKey key, not the GetKey
            ' fallback. A width read from a less specific key is therefore not copied into the new
            ' entry, only the column being set.
            Dim KeyName = JoinKey("Reference_ColumnsWidth", ReferenceName, ReferenceView, Context)
            Dim WidthInfo = Management.Utils.FromJSON(Of Dictionary(Of String, Integer))(GetString(KeyName, "{}"))
            If WidthInfo.ContainsKey(ColumnName) Then
                WidthInfo(ColumnName) = value
            Else
                WidthInfo.Add(ColumnName, value)
            End If
            FSysUserProfile.Settings(KeyName) = Management.Utils.ToJSON(WidthInfo)
        End Set
    End Property

    ''' <summary>
    ''' The stored JSON array keeps its order; with nothing stored, the result is an empty list.
    ''' </summary>
    Public Property ReferenceVisibleColumns(Optional ReferenceName As String = "", Optional ReferenceView As String = "", Optional Context As String = "") As IEnumerable(Of String)
        Get
            Return Management.Utils.FromJSON(Of List(Of String))(GetString(GetKey("Reference_VisibleColumns", ReferenceName, ReferenceView, Context), "[]"))
        End Get
        Set(value As IEnumerable(Of String))
            FSysUserProfile.Settings(JoinKey("Reference_VisibleColumns", ReferenceName, ReferenceView, Context)) = Management.Utils.ToJSON(value)
        End Set
    End Property

    Public Property ReferenceGroupedColumns(Optional ReferenceName As String = "", Optional ReferenceView As String = "", Optional Context As String = "") As IEnumerable(Of String)
        Get
            Return Management.Utils.FromJSON(Of List(Of String))(GetString(GetKey("Reference_GroupColumns", ReferenceName, ReferenceView, Context), "[]"))
        End Get
        Set(value As IEnumerable(Of String))
            FSysUserProfile.Settings(JoinKey("Reference_GroupColumns", ReferenceName, ReferenceView, Context)) = Management.Utils.ToJSON(value)
        End Set
    End Property

    Public Property IsReferenceGroupPanelVisible(Optional ReferenceName As String = "", Optional ReferenceView As String = "", Optional Context As String = "") As Boolean
        Get
            Return GetBoolean(GetKey("Reference_IsGroupPanelVisible", ReferenceName, ReferenceView, Context), False)
        End Get
        Set(value As Boolean)
            FSysUserProfile.Settings(JoinKey("Reference_IsGroupPanelVisible", ReferenceName, ReferenceView, Context)) = value
        End Set
    End Property

    Public Property IsReferenceFilterPanelVisible(Optional ReferenceName As String = "", Optional ReferenceView As String = "", Optional Context As String = "") As Boolean
        Get
            Return GetBoolean(GetKey("Reference_IsFilterPanelVisible", ReferenceName, ReferenceView, Context), True)
        End Get
        Set(value As Boolean)
            FSysUserProfile.Settings(JoinKey("Reference_IsFilterPanelVisible", ReferenceName, ReferenceView, Context)) = value
        End Set
    End Property

    Public Property ReferenceCurrentPeriodFilteringEnabled() As Boolean
        Get
            Return GetBoolean("Reference_EnableCurrentPeriodFilter", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Reference_EnableCurrentPeriodFilter") = value
        End Set
    End Property

#End Region

#Region "Reference records user profile"

    Public Property ReferenceRecordCurrentPeriodFilteringEnabled() As Boolean
        Get
            Return GetBoolean("ReferenceRecord_EnableCurrentPeriodFilter", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("ReferenceRecord_EnableCurrentPeriodFilter") = value
        End Set
    End Property

#End Region

#Region "CustomWork user profile"

    Public Property CustomWorkCurrentPeriodFilteringEnabled() As Boolean
        Get
            Return GetBoolean("CustomWork_EnableCurrentPeriodFilter", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("CustomWork_EnableCurrentPeriodFilter") = value
        End Set
    End Property

#End Region

#Region "Folder user profile"

    Public Property FolderCurrentPeriodFilteringEnabled() As Boolean
        Get
            Return GetBoolean("Folder_EnableCurrentPeriodFilter", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Folder_EnableCurrentPeriodFilter") = value
        End Set
    End Property

#End Region

#Region "Document user profile"

    Public Property DocumentCurrentPeriodFilteringEnabled() As Boolean
        Get
            Return GetBoolean("Document_EnableCurrentPeriodFilter", False)
        End Get
        Set(ByVal value As Boolean)
            FSysUserProfile.Settings("Document_EnableCurrentPeriodFilter") = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The profile is assigned first because the next line stamps the detected device onto it. The
    ''' cache must exist before any last-objects member is used, since those members index
    ''' FLastObjectsDictByType directly.
    ''' </summary>
    Friend Sub New(ByVal UserProfile As API.UserProfile)
        FSysUserProfile = UserProfile
        FSysUserProfile.DeviceID = GetDeviceID()
        InitLastObjectsCache()
    End Sub

    Private Sub InitLastObjectsCache()
        FLastObjectsDictByType = New Dictionary(Of ObjectType, List(Of Models.Link))
    End Sub

    ''' <summary>
    ''' Only types that were loaded or added during this session are in the cache, so stored lists
    ''' for other types are left untouched.
    ''' </summary>
    Public Sub SyncLastObjectsToDb()
        For Each kvp In FLastObjectsDictByType
            FSysUserProfile.Settings("Explorer_LastOpened_" & kvp.Key, True) = Management.Utils.ToJSON(kvp.Value)
        Next
    End Sub

    Private Function GetDeviceID() As DeviceID
        ' Tablet is tested first, so a device reported as both tablet and mobile counts as Tablet;
        ' anything matching none of the checks is Desktop.
        If TelreLor.WebAccess.Management.Utils.IsTablet Then
            Return DeviceID.Tablet
        ElseIf TelreLor.WebAccess.Management.Utils.IsSmartphone OrElse TelreLor.WebAccess.Management.Utils.IsMobile OrElse TelreLor.WebAccess.Management.Utils.IsIEMobile Then
            Return DeviceID.MobilePhone
        Else
            Return DeviceID.Desktop
        End If
    End Function

    Private Function GetInteger(ByVal ParamName As String, ByVal DefaultValue As Integer) As Integer
        ' The function name serves as the out variable for TryParse, which sets it to 0 on failure
        ' before the default replaces it.
        If Not Integer.TryParse(FSysUserProfile.Settings(ParamName), GetInteger) Then GetInteger = DefaultValue
    End Function

    ''' <summary>
    ''' Dates are stored as tick counts; a missing or unparsable entry yields the default date
    ''' rebuilt from its own ticks.
    ''' </summary>
    Private Function GetDate(ByVal ParamName As String, ByVal DefaultValue As Date) As Date
        Dim Ticks As Long
        If Not Long.TryParse(FSysUserProfile.Settings(ParamName), Ticks) Then Ticks = DefaultValue.Ticks
        Return New Date(Ticks)
    End Function

    Private Function GetFloat(ByVal ParamName As String, ByVal DefaultValue As Integer) As Single
        ' The Integer default widens to Single when TryParse fails.
        If Not Single.TryParse(FSysUserProfile.Settings(ParamName), GetFloat) Then GetFloat = DefaultValue
    End Function

    Private Function GetString(ByVal ParamName As String, ByVal DefaultValue As String) As String
        GetString = FSysUserProfile.Settings(ParamName)
        ' An empty string counts as missing, so a stored "" also yields the default.
        If String.IsNullOrEmpty(GetString) Then GetString = DefaultValue
    End Function

    Private Function GetBoolean(ByVal ParamName As String, ByVal DefaultValue As Boolean) As Boolean
        ' Boolean.TryParse accepts "True" and "False" in any letter case; anything else, including
        ' an empty or absent entry, gives the default.
        If Not Boolean.TryParse(FSysUserProfile.Settings(ParamName), GetBoolean) Then GetBoolean = DefaultValue
    End Function

    ''' <summary>
    ''' Tries the longest key first, then drops trailing subkeys one at a time, skipping empty ones.
    ''' It stops at the first key whose Settings value is not Nothing. If none matches, the loop
    ''' ends at i = 0 with the bare ParamName. With subkeys ("Docs", "", "") the first three tries
    ''' are all "ParamName_Docs".
    ''' </summary>
    Private Function GetKey(ByVal ParamName As String, ByVal ParamArray SubKeys() As String)
        Dim ActualKey = ParamName
        For i = SubKeys.Length To 0 Step -1
            Dim SearchKey = String.Join("_", SubKeys.Take(i).Where(Function(SK) Not String.IsNullOrEmpty(SK)))
            ActualKey = If(String.IsNullOrEmpty(SearchKey), ParamName, ParamName & "_" & SearchKey)
            ' The test is IsNot Nothing rather than empty. A key holding "" therefore stops the
            ' search, and the getter then returns its own default instead of a less specific
            ' value.
            If FSysUserProfile.Settings(ActualKey) IsNot Nothing Then Exit For
        Next
        Return ActualKey
    End Function

    ''' <summary>
    ''' Empty subkeys are dropped, so ("Reference_Filter", "Docs", "", "3") gives
    ''' "Reference_Filter_Docs_3", the same key GetKey tries first for those arguments; with no
    ''' subkeys it is the bare ParamName, as in GetKey.
    ''' </summary>
    Private Function JoinKey(ByVal ParamName As String, ByVal ParamArray SubKeys() As String)
        Return String.Join("_", {ParamName}.Concat(SubKeys.Where(Function(SK) Not String.IsNullOrEmpty(SK))))
    End Function

    ''' <summary>
    ''' Calling LastOpenedObjects only ensures the cache is loaded; its result is discarded. Each
    ''' link is resolved to a live object, and links that resolve to Nothing are left out of the
    ''' result but kept in the cache.
    ''' </summary>
    Public Function GetLastObjects(ObjType As ObjectType) As List(Of BaseDataObject)
        If Not FLastObjectsDictByType.ContainsKey(ObjType) Then
            Dim LO = LastOpenedObjects(ObjType)
        End If
        Return FLastObjectsDictByType(ObjType).Select(Function(ObjInfo) Management.Utils.GetObjectByLink(Management.Utils.ConvertLink_ModelToObject(ObjInfo))).Where(Function(Obj) Obj IsNot Nothing).ToList
    End Function

    Public Sub AddLastObject(Obj As BaseDataObject)
        ' Objects that are still new are not recorded.
        If Obj.IsNew Then Exit Sub
        ' The link records the parent reference name only for reference records; other types get
        ' an empty name.
        Dim ObjInfo = Management.Utils.ConvertLink_ObjectToModel(New API.Link(Obj.ID, Obj.Type, If(Obj.Type = API.ObjectType.ReferenceRecord, CType(Obj, API.ReferenceRecord).ParentReference.Name, "")))
        AddLastObjectInternal(Obj.Type, ObjInfo)
        ' Each object is also recorded under DataObject, which collects recent objects of all
        ' types in one list.
        AddLastObjectInternal(ObjectType.DataObject, ObjInfo)
    End Sub

    ''' <summary>
    ''' Moves the link to the end if it is already present, so the list runs from oldest to newest.
    ''' It then trims from the front to MAX_LAST_OBJECTS. With a limit of 3 and [A, B, C], adding B
    ''' gives [A, C, B]; adding D then gives [C, B, D]. These changes stay in memory until
    ''' SyncLastObjectsToDb.
    ''' </summary>
    Private Sub AddLastObjectInternal(ObjType As ObjectType, Obj As Models.Link)
        If Not FLastObjectsDictByType.ContainsKey(ObjType) Then
            Dim LO = LastOpenedObjects(ObjType)
        End If
        Dim LastObjects = FLastObjectsDictByType(ObjType)
        LastObjects.RemoveAll(Function(link) link.Equals(Obj))
        LastObjects.Add(Obj)
        If LastObjects.Count > Constants.MAX_LAST_OBJECTS Then
            LastObjects.RemoveRange(0, LastObjects.Count - Constants.MAX_LAST_OBJECTS)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same move-to-end and trim-from-front rule as AddLastObjectInternal, bounded by
    ''' MAX_RUNS_SAVE. Unlike the last-objects cache, the list is persisted at once.
    ''' </summary>
    Public Sub AddLastRunComponent(ComponentID As String)
        Dim LRC As List(Of String) = LastRunComponents
        LRC.Remove(ComponentID)
        LRC.Add(ComponentID)
        If LRC.Count > Constants.MAX_RUNS_SAVE Then
            LRC.RemoveRange(0, LRC.Count - Constants.MAX_RUNS_SAVE)
        End If
        FSysUserProfile.Settings("Explorer_LastRunComponents", True) = TelreLor.WebAccess.Management.Utils.ToJSON(LRC)
    End Sub

    Public Sub ClearReferenceFilterValues(ReferenceName As String, Optional ReferenceView As String = "", Optional Context As String = "")
        ' Blanks the entry at the exact JoinKey key; GetString reads an empty value back as its
        ' default.
        FSysUserProfile.Settings(JoinKey("Reference_ColumnFilters", ReferenceName, ReferenceView, Context)) = ""
    End Sub
End Class
