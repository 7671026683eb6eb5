Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports SBRSE.Server

Namespace API

    ''' <summary>
    ''' The application: the connection to the system's server, the per-session values of all
    ''' users, the configuration of the system and the diagnostic counters.
    ''' </summary>
    Public Class Application

        Private Shared FSettings As WebAccessSettings
        Private Shared FStore As ServerStore
        Private Shared FDefaultCulture As CultureInfo = CultureInfo.CurrentCulture
        Private Shared ReadOnly FSessionStorage As New SessionStorage
        Private Shared ReadOnly FCounters As New List(Of Diagnostics.Counter)

        ''' <summary>The store of the system's server, once Initialize has run.</summary>
        Friend Shared ReadOnly Property Store As ServerStore
            Get
                If FStore Is Nothing Then Throw New InvalidOperationException("The application is not initialized.")
                Return FStore
            End Get
        End Property

        Public Shared Sub LoadDependencies(Settings As WebAccessSettings)
            FSettings = Settings
        End Sub

        ''' <summary>
        ''' Connects to the server named by the settings. The server's data file is found
        ''' relative to the folder that holds SBRSE.config, the site's root.
        ''' </summary>
        Public Shared Sub Initialize(Settings As WebAccessSettings, ConfigFileName As String, AppDataPath As String,
                                     Dependencies As Object, MetadataCacheState As ApplicationMetadataCacheState,
                                     Culture As CultureInfo, Memory As MemorySettings, ApplicationName As String)
            FSettings = Settings
            If Culture IsNot Nothing Then FDefaultCulture = Culture
            Dim DataFile = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(ConfigFileName), Settings.ServerDataFile))
            FStore = ServerStore.Load(DataFile)
        End Sub

        Public Shared ReadOnly Property Settings As WebAccessSettings
            Get
                Return FSettings
            End Get
        End Property

        Public Shared ReadOnly Property DefaultCulture As CultureInfo
            Get
                Return FDefaultCulture
            End Get
        End Property

        Public Shared ReadOnly Property Language As ApplicationLanguage
            Get
                Return If(String.Equals(Store.System.Language, "ru", StringComparison.OrdinalIgnoreCase),
                          ApplicationLanguage.ru, ApplicationLanguage.en)
            End Get
        End Property

        Public Shared ReadOnly Property SystemCode As String
            Get
                Return Store.System.Code
            End Get
        End Property

        ''' <summary>True when the culture is one of the languages the settings name.</summary>
        Public Shared Function CheckLanguage(CultureName As String) As Boolean
            Return Not String.IsNullOrEmpty(CultureName) AndAlso FSettings.Languages.ContainsKey(CultureName)
        End Function

        ''' <summary>
        ''' A configuration value of the system; "" when it is not set. Values of one user
        ''' are kept under the user's code, system-wide ones under "" (or "dbo").
        ''' </summary>
        Public Shared Property SBConfiguration(Name As String, Optional UserCode As String = "", Optional Cached As Boolean = False) As String
            Get
                Dim Result As String = Nothing
                SyncLock Store.Configuration
                    If Store.Configuration.TryGetValue(ConfigurationKey(Name, UserCode), Result) Then Return Result
                End SyncLock
                Return ""
            End Get
            Set(value As String)
                SyncLock Store.Configuration
                    Store.Configuration(ConfigurationKey(Name, UserCode)) = value
                End SyncLock
            End Set
        End Property

        Private Shared Function ConfigurationKey(Name As String, UserCode As String) As String
            If String.IsNullOrEmpty(UserCode) OrElse String.Equals(UserCode, "dbo", StringComparison.OrdinalIgnoreCase) Then Return Name
            Return Name & "@" & UserCode
        End Function

        ''' <summary>A value kept for one session (or any other key) of the application.</summary>
        Public Shared Property Session(SessionID As String, Name As String) As Object
            Get
                Return FSessionStorage.Item(SessionID, Name)
            End Get
            Set(value As Object)
                FSessionStorage.Item(SessionID, Name) = value
            End Set
        End Property

        Public Shared ReadOnly Property SessionStorage As SessionStorage
            Get
                Return FSessionStorage
            End Get
        End Property

        ''' <summary>Registers the counter; one registered again under its category and name replaces the earlier one.</summary>
        Public Shared Sub RegisterCounter(Counter As Diagnostics.Counter)
            SyncLock FCounters
                Dim Index = FCounters.FindIndex(Function(C) String.Equals(C.Category, Counter.Category, StringComparison.OrdinalIgnoreCase) AndAlso
                                                           String.Equals(C.Name, Counter.Name, StringComparison.OrdinalIgnoreCase))
                If Index >= 0 Then FCounters(Index) = Counter : Return
                FCounters.Add(Counter)
            End SyncLock
        End Sub

        Public Shared Function DiagnosticCounters(Category As String) As IEnumerable(Of Diagnostics.Counter)
            SyncLock FCounters
                Return FCounters.Where(Function(C) String.Equals(C.Category, Category, StringComparison.OrdinalIgnoreCase)).ToList()
            End SyncLock
        End Function

        ''' <summary>Asks the server's licence service; throws NoLicenseAvailable without a licence.</summary>
        Public Shared Sub CheckServerLicense(DatabaseServer As String, DatabaseName As String, LicenseCode As String)
            If Not IsServerLicenseAvailable(LicenseCode) Then Throw New Exceptions.NoLicenseAvailable(LicenseCode)
        End Sub

        Public Shared Function IsServerLicenseAvailable(LicenseCode As String) As Boolean
            Return AvailableLicensesCount(LicenseCode, False) > 0
        End Function

        Public Shared Function AvailableLicensesCount(LicenseCode As String, Reserve As Boolean) As Integer
            Return LicenseService.AvailableLicensesCount(LicenseCode)
        End Function

    End Class

    ''' <summary>The values kept per session, with the time each session was last used.</summary>
    Public Class SessionStorage
        Private ReadOnly FValues As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, Object))
        Private ReadOnly FLastAccess As New ConcurrentDictionary(Of String, Date)

        Default Public Property Item(SessionID As String, Name As String) As Object
            Get
                FLastAccess(SessionID) = Date.Now
                Dim Values As ConcurrentDictionary(Of String, Object) = Nothing
                Dim Result As Object = Nothing
                If FValues.TryGetValue(SessionID, Values) AndAlso Values.TryGetValue(Name, Result) Then Return Result
                Return Nothing
            End Get
            Set(value As Object)
                FLastAccess(SessionID) = Date.Now
                FValues.GetOrAdd(SessionID, Function(K) New ConcurrentDictionary(Of String, Object))(Name) = value
            End Set
        End Property

        ''' <summary>When the session was last used; Date.MinValue for one never used.</summary>
        Public Function GetLastAccess(SessionID As String) As Date
            Dim Result As Date
            If FLastAccess.TryGetValue(SessionID, Result) Then Return Result
            Return Date.MinValue
        End Function

        Public Sub Clear(SessionID As String)
            Dim Values As ConcurrentDictionary(Of String, Object) = Nothing
            FValues.TryRemove(SessionID, Values)
            Dim LastAccess As Date
            FLastAccess.TryRemove(SessionID, LastAccess)
        End Sub
    End Class

    ''' <summary>
    ''' The settings of the application: the server from the connection string named SBRSE
    ''' (Server, Database), and the appSettings DefaultLanguage, Languages (culture names
    ''' separated by ";"), ServerDataFile and any custom parameter.
    ''' </summary>
    Public Class WebAccessSettings
        Private ReadOnly FAppSettings As Specialized.NameValueCollection

        Public ReadOnly Property DatabaseServer As String
        Public ReadOnly Property DatabaseName As String
        Public ReadOnly Property DefaultLanguage As String
        Public ReadOnly Property ServerDataFile As String
        Public ReadOnly Property Languages As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ConnectionStrings As ConnectionStringSettingsCollection, AppSettings As Specialized.NameValueCollection)
            FAppSettings = AppSettings
            Dim Connection = ConnectionStrings("SBRSE")
            If Connection IsNot Nothing Then
                Dim Builder As New Data.Common.DbConnectionStringBuilder With {.ConnectionString = Connection.ConnectionString}
                Dim Value As Object = Nothing
                If Builder.TryGetValue("Server", Value) Then DatabaseServer = CStr(Value)
                If Builder.TryGetValue("Database", Value) Then DatabaseName = CStr(Value)
            End If
            DefaultLanguage = If(AppSettings("DefaultLanguage"), "")
            ServerDataFile = If(AppSettings("ServerDataFile"), "")
            For Each Name In If(AppSettings("Languages"), DefaultLanguage).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Languages(Name.Trim()) = CultureInfo.GetCultureInfo(Name.Trim()).NativeName
            Next
        End Sub

        Public ReadOnly Property CustomParam(Name As String) As String
            Get
                Return FAppSettings(Name)
            End Get
        End Property
    End Class

    ''' <summary>The telrelor.memory section: how much memory the application's caches may take.</summary>
    Public Class MemorySettings
        Inherits ConfigurationSection

        <ConfigurationProperty("maxCacheSizeMB", DefaultValue:=64)>
        Public ReadOnly Property MaxCacheSizeMB As Integer
            Get
                Return CInt(Me("maxCacheSizeMB"))
            End Get
        End Property
    End Class

    Public Class SessionManager
        ''' <summary>The culture of the server: the application's default culture.</summary>
        Public Shared ReadOnly Property PrimaryCulture As CultureInfo
            Get
                Return Application.DefaultCulture
            End Get
        End Property
    End Class

End Namespace
