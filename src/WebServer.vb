' Holds the web application's process-wide state as shared fields: configuration sections,
' authentication providers, diagnostic counters and samplers, logs and the server culture. Start
' fills these fields in a fixed order. It reads settings from configuration, then sets up logging
' so that later failures can be logged. It then builds the application core, the providers, the
' view settings, the counters and the caches, and hooks the document import and export events. The
' public properties only hand out these fields, so most hold Nothing until Start has run. Stop
' disposes the tracer and the samplers and closes the report application pool.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.API.Diagnostics
Imports TelreLor.WebAccess.Diagnostics
Imports TelreLor.WebAccess.Settings
Imports TelreLor.WebAccess.Authentication
Imports System.IO
Imports System.Globalization
Imports System.Web
Imports System.Web.Configuration
Imports System.Configuration
Imports System.Threading
Imports System.Runtime.Serialization
Imports TelreLor.Foundation
Imports TelreLor.Foundation.Data
Imports TelreLor.Foundation.Cache
Imports SBRSE

Public Class WebServer

#Region "Локализация"

    ''' <summary>
    ''' Backing cache for ServerCulture; it is Nothing until the first read.
    ''' </summary>
    Private Shared FServerCulture As CultureInfo = Nothing

    ''' <summary>
    ''' Reads SessionManager.PrimaryCulture on first access and keeps it. If that yields Nothing,
    ''' the next read asks again. EncodingCodePage is derived from this property.
    ''' </summary>
    Public Shared ReadOnly Property ServerCulture As CultureInfo
        Get
            If FServerCulture Is Nothing Then
                FServerCulture = SessionManager.PrimaryCulture
            End If
            Return FServerCulture
        End Get
    End Property

#End Region

#Region "Провайдеры аутентификации"

    ''' <summary>
    ''' Filled by LoadAuthenticationProviders during Start and keyed by each provider's configured
    ''' Name, using the dictionary's default case-sensitive string comparison.
    ''' </summary>
    Private Shared FAuthenticationProviders As Dictionary(Of String, IAuthenticationProvider)
    ''' <summary>
    ''' Copied from the AlternateProvider of the telrelor.authentication section in LoadSettings.
    ''' </summary>
    Private Shared FAlternateAuthenticationProviderName As String

    Public Shared ReadOnly Property AuthenticationProviders As IEnumerable(Of IAuthenticationProvider)
        Get
            Return FAuthenticationProviders.Values
        End Get
    End Property

    ''' <summary>
    ''' Looks the name up exactly as given. An unknown name raises
    ''' AuthenticationProviderNotFoundException instead of returning Nothing.
    ''' </summary>
    Public Shared ReadOnly Property AuthenticationProvider(Name As String) As IAuthenticationProvider
        Get
            Dim Provider As IAuthenticationProvider = Nothing
            If Not FAuthenticationProviders.TryGetValue(Name, Provider) Then
                Throw New AuthenticationProviderNotFoundException
            End If
            Return Provider
        End Get
    End Property

    ''' <summary>
    ''' Returns the configured alternate provider unless it is the caller's own primary provider.
    ''' The primary check ignores case but the dictionary lookup does not. With alternate name
    ''' Forms, asking for primary forms throws. A provider stored under the key forms would not be
    ''' found for alternate name Forms either.
    ''' </summary>
    Public Shared ReadOnly Property AlternateAuthenticationProvider(PrimaryProviderName As String) As IAuthenticationProvider
        Get
            Dim Provider As IAuthenticationProvider = Nothing
            If FAlternateAuthenticationProviderName.Equals(PrimaryProviderName, StringComparison.OrdinalIgnoreCase) Then
                Throw New AuthenticationProviderNotFoundException
            End If
            If Not FAuthenticationProviders.TryGetValue(FAlternateAuthenticationProviderName, Provider) Then
                Throw New AuthenticationProviderNotFoundException
            End If
            Return Provider
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Takes the ANSI code page of ServerCulture and swaps only 1252 for 1250. A culture reporting
    ''' 1251 yields 1251, and one reporting 1252 yields 1250.
    ''' </summary>
    Public Shared ReadOnly Property EncodingCodePage As Integer
        Get
            If ServerCulture.TextInfo.ANSICodePage <> 1252 Then
                Return ServerCulture.TextInfo.ANSICodePage
            Else
                Return 1250
            End If
        End Get
    End Property

#Region "Настройки веб-сайта"

    Private Shared FSessionStateSettings As SessionStateSection
    Private Shared FAppSettings As WebAccessSettings
    ''' <summary>
    ''' Storage settings from the telrelor.cache section, keyed by Name. The dictionary is created
    ''' here, so it is never Nothing, and it stays empty when that section is absent.
    ''' </summary>
    Private Shared FStorageSettings As New Dictionary(Of String, StorageSetting)
    Private Shared FMemorySettings As MemorySettings
    Private Shared FDiagnosticSettings As DiagnosticsSettings
    Private Shared FCacheSettings As CacheSettings
    Private Shared FAuthenticationSettings As AuthenticationSettings

    Private Shared FDefaultPage As String
    Private Shared FLoginPage As String
    Public Shared ReadOnly Property SessionStateSettings As SessionStateSection
        Get
            Return FSessionStateSettings
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings As WebAccessSettings
        Get
            Return FAppSettings
        End Get
    End Property

    Public Shared ReadOnly Property MemorySettings As MemorySettings
        Get
            Return FMemorySettings
        End Get
    End Property

    Public Shared ReadOnly Property DiagnosticSettings As DiagnosticsSettings
        Get
            Return FDiagnosticSettings
        End Get
    End Property

    Public Shared ReadOnly Property CacheSettings As CacheSettings
        Get
            Return FCacheSettings
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a storage name that was not configured, instead of throwing as
    ''' AuthenticationProvider does.
    ''' </summary>
    Public Shared ReadOnly Property CacheStorageSettings(StorageName As String) As StorageSetting
        Get
            Dim Result As StorageSetting = Nothing
            If FStorageSettings.TryGetValue(StorageName, Result) Then
                Return Result
            End If
            Return Nothing
        End Get
    End Property

#End Region

#Region "Диагностика и мeтрики"

    Private Shared FRequestTracer As RequestTracer
    Private Shared FClientStatisticsLog As ClientStatisticsLog
    Private Shared FClientLog As ClientLog

    ''' <summary>
    ''' Created in InitializeDiagnosticRoutiness. It holds one sampler per configured sampling
    ''' entry, including samplers that were never started.
    ''' </summary>
    Private Shared FCounterSamplers As List(Of CounterSampler)

    Private Shared FUserCountCounter As SimpleCounter
    Private Shared FCustomWorkCacheHitCounter As SimpleCounter
    Private Shared FCustomWorkCacheQueryCounter As SimpleCounter
    Private Shared FLastUsedAndFavoriteHitCounter As SimpleCounter
    Private Shared FUserSelectionCounter As SimpleCounter
    Private Shared FDocumentVersionsCacheHitCounter As SimpleCounter
    Private Shared FDocumentVersionsCacheQueryCounter As SimpleCounter

    Public Shared ReadOnly Property RequestTracer As RequestTracer
        Get
            Return FRequestTracer
        End Get
    End Property

    Public Shared ReadOnly Property ClientStatisticsLog As ClientStatisticsLog
        Get
            Return FClientStatisticsLog
        End Get
    End Property

    Public Shared ReadOnly Property ClientLog As ClientLog
        Get
            Return FClientLog
        End Get
    End Property

    Public Shared ReadOnly Property CounterSampler As IEnumerable(Of CounterSampler)
        Get
            Return FCounterSamplers
        End Get
    End Property

    ''' <summary>
    ''' Picks the first sampler whose Category equals the argument exactly, or Nothing when none
    ''' matches.
    ''' </summary>
    Public Shared ReadOnly Property CounterSampler(Category As String) As CounterSampler
        Get
            Return FCounterSamplers.Where(
                            Function(S As CounterSampler)
                                Return S.Category = Category
                            End Function).FirstOrDefault
        End Get
    End Property

    Public Shared ReadOnly Property UserCountCounter As SimpleCounter
        Get
            Return FUserCountCounter
        End Get
    End Property

    Public Shared ReadOnly Property CustomWorkCacheHitCounter As SimpleCounter
        Get
            Return FCustomWorkCacheHitCounter
        End Get
    End Property

    Public Shared ReadOnly Property LastUsedAndFavoriteHitCounter As SimpleCounter
        Get
            Return FLastUsedAndFavoriteHitCounter
        End Get
    End Property

    Public Shared ReadOnly Property UserSelectionCounter As SimpleCounter
        Get
            Return FUserSelectionCounter
        End Get
    End Property

    Public Shared ReadOnly Property DocumentVersionsCacheHitCounter As SimpleCounter
        Get
            Return FDocumentVersionsCacheHitCounter
        End Get
    End Property

    Public Shared ReadOnly Property CustomWorkCacheQueryCounter As SimpleCounter
        Get
            Return FCustomWorkCacheQueryCounter
        End Get
    End Property

    Public Shared ReadOnly Property DocumentVersionsCacheQueryCounter As SimpleCounter
        Get
            Return FDocumentVersionsCacheQueryCounter
        End Get
    End Property

#End Region

    Public Shared ReadOnly Property AuthenticationSettings As AuthenticationSettings
        Get
            Return FAuthenticationSettings
        End Get
    End Property
    Public Shared ReadOnly Property DefaultPage As String
        Get
            Return FDefaultPage
        End Get
    End Property
    Public Shared ReadOnly Property LoginPage As String
        Get
            Return FLoginPage
        End Get
    End Property

    ''' <summary>
    ''' Becomes True only as the last step of Start, so an exception anywhere in Start leaves it
    ''' False.
    ''' </summary>
    Public Shared ReadOnly Property IsInitialized As Boolean
        Get
            Return FIsInitialized
        End Get
    End Property

    ''' <summary>
    ''' Reads every configuration section the rest of Start depends on, so it must run first.
    ''' Missing telrelor.memory, telrelor.diagnostics or telrelor.cache sections leave their fields
    ''' Nothing, and later steps check for that. DirectCast raises InvalidCastException if a section
    ''' has another type.
    ''' </summary>
    Private Shared Sub LoadSettings(Server As HttpServerUtility)

        'Настройки сессии
        FSessionStateSettings = DirectCast(WebConfigurationManager.GetSection("system.web/sessionState"), SessionStateSection)

        'Строки подключения
        FAppSettings = New WebAccessSettings(ConfigurationManager.ConnectionStrings, ConfigurationManager.AppSettings)

        FMemorySettings = DirectCast(ConfigurationManager.GetSection("telrelor.memory"), MemorySettings)

        'Настройки диагностики
        FDiagnosticSettings = DirectCast(ConfigurationManager.GetSection("telrelor.diagnostics"), DiagnosticsSettings)

        'Настройки кэша
        FCacheSettings = DirectCast(ConfigurationManager.GetSection("telrelor.cache"), CacheSettings)

        'Настройки хранилищ
        If FCacheSettings IsNot Nothing Then
            For Each STG In FCacheSettings.Storages
                ' Uses indexer assignment, so of two storages with the same Name the later one is
                ' kept. CreateCache finds storages through this dictionary by StorageName.
                FStorageSettings(STG.Name) = DirectCast(STG, StorageSetting)
            Next
        End If


        ' Аутентификация и авторизация
        FAuthenticationSettings = DirectCast(ConfigurationManager.GetSection("telrelor.authentication"), AuthenticationSettings)
        ' The telrelor.authentication section is required, because its AlternateProvider is
        ' read without a Nothing check.
        FAlternateAuthenticationProviderName = FAuthenticationSettings.AlternateProvider

        ' Форма аутентификации
        Dim asp = DirectCast(ConfigurationManager.GetSection("system.web/authentication"), AuthenticationSection)
        ' Default and login URLs come from the forms element of system.web/authentication and are
        ' exposed through DefaultPage and LoginPage.
        FDefaultPage = asp.Forms.DefaultUrl
        FLoginPage = asp.Forms.LoginUrl
    End Sub

    ''' <summary>
    ''' Sets up SBRSE logging through LogProxy and must precede any LogInfo or LogException call in
    ''' Start. It reads FDiagnosticSettings.ServerLogs with no Nothing check, so it needs the
    ''' telrelor.diagnostics section, unlike InitializeDiagnosticRoutiness.
    ''' </summary>
    Private Shared Sub InitializeLogs(Server As HttpServerUtility, LogCulture As CultureInfo)
        'Logging setup
        Dim FormatString As String = ""
        Dim HostName As String = Server.MachineName

        Dim LogFolderPath As String = FDiagnosticSettings.ServerLogs.FolderPath
        ' A configured folder is used only if it already exists; it is not created, and otherwise
        ' the site's Logs folder is used. On a host named WEB01 the file is WEB01.WebAccess.log in
        ' that folder.
        If Not Directory.Exists(LogFolderPath) Then LogFolderPath = Server.MapPath("~/Logs")
        Dim LogPath As String = Path.Combine(LogFolderPath, HostName & ".WebAccess.log")

        'Инициалищируем логирование
        LogProxy.Initialize(Server.MapPath("~/SBRSE.config"), LogCulture)

        ' Регистриуем источник сообщений
        LogProxy.AddSource("Server")
        ' Sources have to be registered before AttachTarget links them to the file target below.
        LogProxy.AddSource("Settings")

        ' Each line is tab-separated: date and time in the log culture's short date and long time
        ' patterns, then category, severity and message, then every dictionary value followed by a
        ' tab.
        FormatString = "{timestamp(local:" & LogCulture.DateTimeFormat.ShortDatePattern & ")}{tab}" &
                "{timestamp(local:" & LogCulture.DateTimeFormat.LongTimePattern & ")}{tab}" &
                "{category}{tab}" &
                "{severity}{tab}" &
                "{message}{tab}{dictionary({value}{tab})}"
        ' Регистрируем форматтер
        Dim FormatId As Integer = LogProxy.CreateFormatter(FormatString)
        'логирование в файл
        Dim FileTargetId As Integer = LogProxy.CreateTarget(LogPath, FormatId)
        ' Назначаем
        LogProxy.AttachTarget("Server", FileTargetId)
        ' Both sources share one file target and one formatter, so their messages go to the same
        ' file.
        LogProxy.AttachTarget("Settings", FileTargetId)

    End Sub

    ''' <summary>
    ''' Builds the tracer, the performance counters, the counter samplers and the client log
    ''' writers. When the telrelor.diagnostics section is absent, every feature is off and every
    ''' folder path is empty, so each writer gets its default folder under ~/Logs. Counters are
    ''' created and registered regardless of the settings; only tracing, sampling and client logs
    ''' follow the enabled flags.
    ''' </summary>
    Private Shared Sub InitializeDiagnosticRoutiness(Server As HttpServerUtility)
        Dim TracingEnabled As Boolean
        Dim CountersEnabled As Boolean
        Dim ClientStatisticEnabled As Boolean
        Dim ClientLogsEnabled As Boolean

        Dim TracerFolderPath As String
        Dim CountersFolderPath As String
        Dim ClientStatisticsFolderPath As String
        Dim ClientLogsFolderPath As String


        If FDiagnosticSettings Is Nothing Then
            TracingEnabled = False
            CountersEnabled = False
            ClientStatisticEnabled = False
            ClientLogsEnabled = False
            TracerFolderPath = ""
            CountersFolderPath = ""
            ClientStatisticsFolderPath = ""
            ClientLogsFolderPath = ""
        Else
            TracingEnabled = FDiagnosticSettings.Tracing.IsEnabled
            CountersEnabled = FDiagnosticSettings.Counters.IsEnabled
            ClientStatisticEnabled = FDiagnosticSettings.ClientStatistic.IsEnabled
            ClientLogsEnabled = FDiagnosticSettings.ClientLogs.IsEnabled
            TracerFolderPath = FDiagnosticSettings.Tracing.LogFolderPath
            CountersFolderPath = FDiagnosticSettings.Counters.LogFolderPath
            ClientStatisticsFolderPath = FDiagnosticSettings.ClientStatistic.LogFolderPath
            ClientLogsFolderPath = FDiagnosticSettings.ClientLogs.FolderPath
        End If

        ' Трассировка запросов FRequestTracer
        FRequestTracer = New RequestTracer(CreateFolderIfNotExists(TracerFolderPath, Server.MapPath("~/Logs/Trace")))
        ' The tracer is built even when disabled, so RequestTracer is not Nothing after this step
        ' and Stop can dispose it.
        FRequestTracer.IsEnabled = TracingEnabled


        ' Счетчик производительности: количество пользователей WebAccess
        FUserCountCounter = New SimpleCounter("Server", "UserCount")
        Application.RegisterCounter(FUserCountCounter)

        'Кэши

        'попадание в кэш
        FCustomWorkCacheHitCounter = New SimpleCounter("Cache", "CustomWorkCacheHitCounter")
        Application.RegisterCounter(FCustomWorkCacheHitCounter)


        ' Счетчик производительности: общее количество обращений в кэш
        FCustomWorkCacheQueryCounter = New SimpleCounter("Cache", "CustomWorkCacheQueryCounter")
        Application.RegisterCounter(FCustomWorkCacheQueryCounter)

        ' Счетчик производительности: эффективноств кэша
        Dim CustomWorkCacheEfficiencyCounter As New RatioCounter("Server", "CustomWorkCacheEfficiencyCounter", FCustomWorkCacheHitCounter, FCustomWorkCacheQueryCounter)
        ' Registered after both of its source counters, and it pairs the hit counter with the
        ' query counter it is given.
        Application.RegisterCounter(CustomWorkCacheEfficiencyCounter)

        FDocumentVersionsCacheHitCounter = New SimpleCounter("Cache", "DocumentVersionsCacheHitCounter")
        Application.RegisterCounter(FDocumentVersionsCacheHitCounter)

        FDocumentVersionsCacheQueryCounter = New SimpleCounter("Cache", "DocumentVersionsCacheQueryCounter")
        Application.RegisterCounter(FDocumentVersionsCacheQueryCounter)

        ' Same hit and query pairing, here for the document versions cache.
        Dim DocumentVersionsCacheEfficiencyCounter As New RatioCounter("Server", "DocumentVersionsCacheEfficiencyCounter", FDocumentVersionsCacheHitCounter, FDocumentVersionsCacheQueryCounter)
        Application.RegisterCounter(DocumentVersionsCacheEfficiencyCounter)


        '"Последние используемые" и "Избранные объекты"
        FLastUsedAndFavoriteHitCounter = New SimpleCounter("Cache", "LastUsedAndFavoriteHitCounter")
        Application.RegisterCounter(FLastUsedAndFavoriteHitCounter)

        FUserSelectionCounter = New SimpleCounter("Cache", "UserSelectCounter")
        Application.RegisterCounter(FUserSelectionCounter)

        ' Pairs last-used and favorite hits with all user selections.
        Dim LastUsedAndFavoritesSelectionEfficiencyCounter As New RatioCounter("Server", "LastUsedAndFavoritesSelectionEfficiencyCounter", FLastUsedAndFavoriteHitCounter, FUserSelectionCounter)
        Application.RegisterCounter(LastUsedAndFavoritesSelectionEfficiencyCounter)

        ' Семплеры счетчиков производительности
        FCounterSamplers = New List(Of CounterSampler)
        If FDiagnosticSettings IsNot Nothing Then
            For Each CS As CountersSetting.CountersSamplingSetting In FDiagnosticSettings.Counters.Samplers
                ' Each sampler writes to the configured counters folder. If that path is empty or
                ' cannot be created, it writes to ~/Logs/Counters.
                Dim CounterSampler = New CounterSampler(CS.Category, CreateFolderIfNotExists(CountersFolderPath, Server.MapPath("~/Logs/Counters")), CS.SampleInterval)
                ' Samplers are started and marked enabled only when counters are on. All of them
                ' are kept in the list anyway, so Stop can stop and dispose each one.
                If CountersEnabled Then
                    CounterSampler.Start()
                    CounterSampler.IsEnabled = CountersEnabled
                End If
                FCounterSamplers.Add(CounterSampler)
            Next

        End If

        ' Журналы клиентской статистики
        FClientStatisticsLog = New ClientStatisticsLog(CreateFolderIfNotExists(ClientStatisticsFolderPath, Server.MapPath("~/Logs/ClientStatistics")), ClientStatisticEnabled)

        ' Журналы клиентских логов
        FClientLog = New ClientLog(CreateFolderIfNotExists(ClientLogsFolderPath, Server.MapPath("~/Logs")), ClientLogsEnabled)
    End Sub

    ''' <summary>
    ''' Returns FolderPath after creating it if needed. If FolderPath is Nothing or empty, or
    ''' creating it throws, the exception is logged and DefaultFolderPath is tried the same way. If
    ''' both fail, the empty string is returned. For example, a configured folder that cannot be
    ''' created, plus a default that already exists, gives the default path.
    ''' </summary>
    Private Shared Function CreateFolderIfNotExists(FolderPath As String, DefaultFolderPath As String) As String
        Dim IsDefaultFolder As Boolean = False
        If Not String.IsNullOrEmpty(FolderPath) Then
            Try
                If Not Directory.Exists(FolderPath) Then
                    Directory.CreateDirectory(FolderPath)
                End If
                Return FolderPath
            Catch ex As Exception
                ' Logging here relies on InitializeLogs having run, which Start ensures by calling
                ' it earlier.
                LogException(ex)
                IsDefaultFolder = True
            End Try
        Else
            IsDefaultFolder = True
        End If

        If IsDefaultFolder Then
            Try
                If Not Directory.Exists(DefaultFolderPath) Then
                    Directory.CreateDirectory(DefaultFolderPath)
                End If
                Return DefaultFolderPath
            Catch ex As Exception
                LogException(ex)
            End Try
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Loads dependencies and initializes the application core. It passes the connection settings,
    ''' the SBRSE config file, App_Data, the metadata cache flags combined with Or, the culture and
    ''' the memory settings. It then checks the server license for the configured database and
    ''' stores the jsonSerialization MaxJsonLength in the WEBACCESS session as the serialization
    ''' default.
    ''' </summary>
    Private Shared Sub InitializeApplication(Server As HttpServerUtility, AppCulture As CultureInfo)
        Application.LoadDependencies(FAppSettings)
        'Инициализация приложения
        Application.Initialize(FAppSettings, _
                               Server.MapPath("~/SBRSE.config"), _
                               Server.MapPath("~/App_Data/"), _
                               Nothing, _
                               ApplicationMetadataCacheState.EdocType _
                                Or ApplicationMetadataCacheState.EdocKind _
                                Or ApplicationMetadataCacheState.Entities _
                                Or ApplicationMetadataCacheState.CardsExtension _
                                Or ApplicationMetadataCacheState.ReportsExtension _
                                Or ApplicationMetadataCacheState.WorkProgramTitleType _
                                Or ApplicationMetadataCacheState.UserCaption _
                                Or ApplicationMetadataCacheState.UserDescription, _
                               AppCulture, _
                               FMemorySettings, _
                               "TelreLor.WebAccess")

        'проверяем лицензию сервера
        Application.CheckServerLicense(FAppSettings.DatabaseServer, FAppSettings.DatabaseName, "WEB_ACCESS")
        'задаем настройки сериализации по умолчанию
        Application.Session("WEBACCESS", "MaxJsonLength") = DirectCast(WebConfigurationManager.GetSection("system.web.extensions/scripting/webServices/jsonSerialization"), ScriptingJsonSerializationSection).MaxJsonLength
    End Sub

    ''' <summary>
    ''' Builds one provider per configured entry with a non-blank Type, passing the entry itself as
    ''' the sole constructor argument of its ProviderType. Entries with a blank Type are skipped
    ''' silently. A repeated Name makes Dictionary.Add throw, which aborts Start.
    ''' </summary>
    Private Shared Sub LoadAuthenticationProviders()
        ' Создаем экземпляры провайдеров аутентификации
        FAuthenticationProviders = New Dictionary(Of String, IAuthenticationProvider)
        For Each provider As AuthenticationProviderSettings In FAuthenticationSettings.Providers
            If Not String.IsNullOrWhiteSpace(provider.Type) Then
                FAuthenticationProviders.Add(provider.Name, _
                                    Activator.CreateInstance(provider.ProviderType, New Object() {provider}))
            End If
        Next
    End Sub

    Private Shared Sub LoadViewSettings(Server As HttpServerUtility)
        ' For any language other than CONTERRA or JALTAVEX, ColumnSettings is left
        ' uninitialized.
        Settings.View.init(Server.MapPath("~/App_Data/ImageByExt.xml"))
        ' Column settings are chosen by Application.Language, which Start reaches only after
        ' InitializeApplication.
        Select Case Application.Language
            Case ApplicationLanguage.CONTERRA
                ColumnSettings.Init(Server.MapPath("~/App_Data/ListViewSettings.Conterra.xml"))
            Case ApplicationLanguage.JALTAVEX
                ColumnSettings.Init(Server.MapPath("~/App_Data/ListViewSettings.JALTAVEX.xml"))
        End Select
    End Sub

    ''' <summary>
    ''' Returns Nothing unless Capacity is positive, StorageName names a configured storage, and
    ''' that storage is SqlCe or Memory. Otherwise it creates an LRU repository through
    ''' CacheFactory. Capacity 500 on a Memory storage gives an LRU cache of 500 entries with an
    ''' empty connection string; Capacity 0 gives Nothing.
    ''' </summary>
    Private Shared Function CreateCache(Of TKey As IEquatable(Of TKey), TValue As ISerializable)(Settings As BaseCacheSetting) As IRepository(Of TKey, TValue)
        Dim STG As StorageSetting = Nothing
        Dim result As IRepository(Of TKey, TValue) = Nothing
        With Settings
            If .Capacity > 0 AndAlso FStorageSettings.TryGetValue(.StorageName, STG) Then
                Dim ConnectionString As String = ""
                Dim IsEnabled As Boolean = True
                Dim StorageType As Foundation.Data.StorageType
                Select Case STG.Type
                    Case Global.TelreLor.WebAccess.Settings.StorageType.SqlCe
                        StorageType = Foundation.Data.StorageType.SqlCe
                        ' The database path is mapped through HttpContext.Current, so this branch
                        ' needs a current HTTP context.
                        ConnectionString = "Data Source=" & HttpContext.Current.Server.MapPath(STG.DatabasePath)
                    Case Global.TelreLor.WebAccess.Settings.StorageType.Memory
                        StorageType = Foundation.Data.StorageType.Memory
                        ConnectionString = ""
                    Case Else
                        ' Any other storage type disables the cache, and result stays Nothing.
                        IsEnabled = False
                End Select

                ' создаем кэш
                If IsEnabled Then result = CacheFactory.Instance.CreateRepository(Of TKey, TValue)(.Name, CacheAlgorithm.LRU, .Capacity, StorageType, ConnectionString)
            End If
        End With
        Return result
    End Function

    Private Shared FIsInitialized As Boolean = False

    ''' <summary>
    ''' Runs the whole startup sequence. Each step relies on fields set by the steps above it, so
    ''' their order must be kept.
    ''' </summary>
    Public Shared Sub Start(Server As HttpServerUtility)

        'Настройки
        LoadSettings(Server)

        'установка значения тайм-аута сессии и периодичности запуска таймера сборки неиспользуемых сессий
        SessionHelper.RunTimer(CInt(SessionStateSettings.Timeout.TotalMinutes), 30)

        'Культура приложения
        Dim AppCulture As CultureInfo
        ' A DefaultLanguage that is Nothing or not a valid culture name makes the constructor
        ' throw, and the current thread's culture is used instead.
        Try
            AppCulture = New CultureInfo(FAppSettings.DefaultLanguage)
        Catch ex As Exception
            AppCulture = Thread.CurrentThread.CurrentCulture
        End Try

        'Логирование
        InitializeLogs(Server, AppCulture)

        'Очищаем папку. где сохраняется выгружаемая вложение при импорте
        Try
            ' Deletes each subdirectory of ~/users with all its contents, but keeps files lying
            ' directly in ~/users. Any failure is logged and startup continues, possibly leaving
            ' some directories in place.
            Dim dirs As String() = Directory.GetDirectories(HttpContext.Current.Server.MapPath("~/users"))
            For Each DIR As String In dirs
                Directory.Delete(DIR, True)
            Next
        Catch ex As Exception
            LogException(ex)
        End Try

        LogInfo("!WebAccess starting...")

        'Приложение
        InitializeApplication(Server, AppCulture)

        ' Needs the authentication settings read by LoadSettings. A provider that fails to
        ' construct stops Start before IsInitialized is set.
        LoadAuthenticationProviders()

        LoadViewSettings(Server)

        'Диагностические счетчики, логи...
        InitializeDiagnosticRoutiness(Server)

        'инициализация пула приложений
        API.Reports.SBApplicationPool.Initialize()

        ' кэш
        LogInfo("!WebAccess cache initialization...")
        ' The caches are left unset when the telrelor.cache section is absent.
        If FCacheSettings IsNot Nothing AndAlso FStorageSettings IsNot Nothing Then
            ' кэш рабочих функций
            If FCacheSettings.CustomWorkTree IsNot Nothing Then
                ' Assigned even when CreateCache returns Nothing, so a disabled or misconfigured
                ' cache leaves ModelFactory holding Nothing.
                ModelFactory.WorkTreeCache = WebServer.CreateCache(Of Integer, WorkTreeCacheItem)(FCacheSettings.CustomWorkTree)
                LogInfo("!WebAccess customwork text cache created.")
            End If
            ' кэш версий файла
            If FCacheSettings.DocumentVersionsCache IsNot Nothing Then
                ModelFactory.DocumentVersionsCache = WebServer.CreateCache(Of Integer, DocumentVersionsCacheItem)(FCacheSettings.DocumentVersionsCache)
                LogInfo("!WebAccess document versions cache created.")
            End If
        End If

        LogInfo("!WebAccess cache initialization completed.")

        ' события с электронным документом

        Dim EDocHandlers As New WebAccess.MsOfficeIntegrationLibrary.MsOfficeIntegrationLibrary
        ' One handler serves both the before and after events. The handler object stays referenced
        ' through these delegates on the shared events.
        AddHandler API.EDocument.BeforeExport, AddressOf EDocHandlers.DocumentExportHandler
        AddHandler API.EDocument.AfterExport, AddressOf EDocHandlers.DocumentExportHandler
        AddHandler API.EDocument.BeforeImport, AddressOf EDocHandlers.DocumentImportHandler
        AddHandler API.EDocument.AfterImport, AddressOf EDocHandlers.DocumentImportHandler

        LogInfo("!WebAccess start complete.")
        FIsInitialized = True
    End Sub

    ''' <summary>
    ''' Stops only what a start set going: the tracer and the sampler list are Nothing before
    ''' Start creates them. Each sampler is stopped before it is disposed.
    ''' </summary>
    Public Shared Sub [Stop]()
        ' Останавливаем трассировщик запросов
        If FRequestTracer IsNot Nothing Then FRequestTracer.Dispose()
        ' Останавливаем все семплеры счетчиков
        For Each s In If(FCounterSamplers, New List(Of CounterSampler))
            s.Stop()
            s.Dispose()
        Next
        ' Закрываем приложения пула
        API.Reports.SBApplicationPool.CloseAllApplication()
    End Sub

End Class
