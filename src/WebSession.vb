' Wraps the per-session API context of a web application: shared properties find the context for
' the current session ID and keep per-session objects in its Session store, such as the user
' profile, model factory, component folder cache and private file map. The claims-based Login
' picks how to authenticate, sometimes by impersonating a Windows account obtained from a UPN, and
' then passes to the credential-based Login. That Login calls API.Context.Login, checks
' extensions, copies reference settings and period filters onto the context, stores the profile
' and prepares a per-session upload folder. The shared constructor subscribes to the global
' UserLogin event before the first login, and Logout saves state before logging the context out
' and ending the session cookie.
Imports System.Web
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.API.Exceptions
Imports TelreLor.WebAccess.Management
Imports TelreLor.WebAccess.Management.Utils
Imports TelreLor.WebAccess.Management.EventHandlers
Imports TelreLor.WebAccess.Management.AccessControl
Imports System.IO
Imports TelreLor.Foundation.Security
Imports SBRSE
Imports System.Security.Claims
Imports Microsoft.IdentityModel
Imports System.Globalization
Imports System.Security.Principal
Public Class WebSession

    Public Shared IsWSSLicenseAvailable As Boolean

    ''' <summary>
    ''' Контекст текущей сессии
    ''' </summary>
    ''' <value>Текущий контекст</value>
    ''' <returns>Текущий контекст</returns>
    Public Shared ReadOnly Property Context() As API.Context
        Get
            ' Looks up the context for the current request's session ID, so outside a logged-in
            ' session it yields Nothing.
            Return Context(SessionHelper.SessionID)
        End Get
    End Property

    Public Shared ReadOnly Property Context(ByVal SessionID As String) As API.Context
        Get
            Dim NewContext As API.Context = Nothing
            ' Any exception from API.Context.Current is swallowed, so a failed lookup gives
            ' Nothing instead of an error and every caller must check for Nothing.
            Try
                NewContext = API.Context.Current(SessionID)
            Catch ex As Exception

            End Try
            Return NewContext
        End Get
    End Property

    ''' <summary>
    ''' Доступность контекста
    ''' </summary>
    ''' <returns>True - контекст доступен, False - контекст отсутствует</returns>
    Public Shared ReadOnly Property IsContextAvailable() As Boolean
        Get
            ' Each call resolves the context again through the session ID; nothing is cached here.
            Return Not Context Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Параметры пользователя
    ''' </summary>
    ''' <value>Параметры пользователя</value>
    ''' <returns>Параметры пользователя</returns>
    Public Shared ReadOnly Property Profile() As UserProfile
        Get
            Dim CurrentContext As API.Context = Context
            If Not CurrentContext Is Nothing Then
                ' Returns the UserProfile that the credential-based Login stores under this key,
                ' or Nothing if it was never set.
                Return CurrentContext.Session("UserProfile")
            End If
            Return Nothing
        End Get
    End Property

    Public Shared ReadOnly Property CurrentUserName() As String
        Get
            ' Assigning to the property name sets its return value, so "SYSTEM" is returned when
            ' there is no context, no current user, or the lookup throws and the exception is
            ' logged.
            CurrentUserName = "SYSTEM"
            Try
                Dim CurrentContext As API.Context = Context
                If Not CurrentContext Is Nothing Then
                    If Not CurrentContext.CurrentUser Is Nothing Then
                        CurrentUserName = CurrentContext.CurrentUser.Name
                    End If
                End If
            Catch exp As Exception
                Log.LogException(exp)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Зарегистрирован ли у данного клиента агент
    ''' </summary>
    ''' <returns>True или False</returns>
    Public Shared ReadOnly Property IsAgentAvailable() As Boolean
        Get
            If Not HttpContext.Current Is Nothing AndAlso Not HttpContext.Current.Request Is Nothing Then

                ' The result is True only when both agent cookies are present and both hold "1"; a
                ' missing cookie, any other value, or no current request gives False.
                If Not HttpContext.Current.Request.Cookies(Constants.COOKIE_IS_AGENT_INSTALLED) Is Nothing AndAlso Not HttpContext.Current.Request.Cookies(Constants.COOKIE_IS_AGENT_AVAILABLE) Is Nothing Then
                    If HttpContext.Current.Request.Cookies(Constants.COOKIE_IS_AGENT_INSTALLED).Value <> "1" OrElse HttpContext.Current.Request.Cookies(Constants.COOKIE_IS_AGENT_AVAILABLE).Value <> "1" Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Локализованная к текущему пользователю строка с аргументами
    ''' </summary>
    ''' <param name="ResourceName">Имя ресурса</param>
    ''' <param name="Params">Список параметров</param>
    ''' <returns>Строку, отформатированную согласно переданным параметрам</returns>
    Public Shared ReadOnly Property L(ByVal ResourceName As String, ByVal ParamArray Params() As Object) As String
        Get
            Dim str As String = Localization.GetResourceString(ResourceName)
            ' String.Format runs only when arguments are passed, so text with literal braces comes
            ' back unchanged without arguments; with text "{0} items", L(name, 5) gives "5 items".
            If Not Params Is Nothing AndAlso Params.Length > 0 Then
                Return String.Format(str, Params)
            Else
                Return str
            End If
        End Get
    End Property

    ''' <summary>
    ''' Текущая модельная фабрика
    ''' </summary>
    ''' <value>Модельная фабрика</value>
    ''' <returns>Модельная фабрика</returns>
    Public Shared ReadOnly Property ModelFactory() As ModelFactory
        Get
            Dim CurrentContext As API.Context = Context
            If Not CurrentContext Is Nothing Then
                ' Creates one ModelFactory per session context on first access and returns the
                ' same instance on later calls.
                If CurrentContext.Session("ModelFactory") Is Nothing Then
                    CurrentContext.Session("ModelFactory") = New ModelFactory(CurrentContext)
                End If
                Return CurrentContext.Session("ModelFactory")
            End If
            Return Nothing
        End Get
    End Property

    Public Shared ReadOnly Property Reference(ByVal Name As String, Optional ByVal DisableSpecialProcessing As Boolean = False) As IReferenceQuery
        Get
            ' Needs a current context, because Context is used here without a check for Nothing.
            Dim r = Context.References.Reference(Name)
            ' Three reference names get specialised query wrappers unless DisableSpecialProcessing
            ' is True; any other name gets a shared or general wrapper depending on IsShared.
            If DisableSpecialProcessing = False Then
                Select Case Name
                    Case SBRSE.Constants.StandardRoutesReference.REFERENCE_NAME
                        Return New StandardRoutesReferenceQuery(r)
                    Case SBRSE.Constants.DocumentKindsReference.REFERENCE_NAME
                        Return New DocumentKindsReferenceQuery(r)
                    Case SBRSE.Constants.DocumentCardTypesReference.REFERENCE_NAME
                        Return New DocumentCardTypesReferenceQuery(r)
                End Select
            End If
            If r.IsShared Then
                Return New SharedReferenceQuery(Context.References.Reference(Name))
            Else
                Return New GeneralReferenceQuery(Context.References.Reference(Name))
            End If
        End Get
    End Property

    Public Shared ReadOnly Property ComponentsFolderCache() As Dictionary(Of Integer, ComponentsFolderCacheEntry)
        Get
            Dim CurrentContext As API.Context = Context
            If Not CurrentContext Is Nothing Then
                ' The cache object is placed in the session by ComponentsFolderCacheInitialization
                ' at login, and this cast and the read of Items rely on that handler having run
                ' for the context.
                Return CType(CurrentContext.Session("ComponentFolderCache"), ComponentsFolderCache).Items
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Статический конструктор класса WebSession
    ''' </summary>
    Shared Sub New()
        ' Both handlers attach to the global UserLogin event once, when the class is first used,
        ' so they are in place before the first call to Login.
        AddHandler API.Context.UserLogin, AddressOf LoginAuditHandler
        AddHandler API.Context.UserLogin, AddressOf ComponentsFolderCacheInitialization
    End Sub

    ''' <summary>
    ''' Обработчик аудита доступа
    ''' </summary>
    ''' <param name="Args">Параметры события</param>
    Private Shared Sub LoginAuditHandler(ByVal Args As TriggerArgs)
        ' The cast assumes the trigger arguments are always AuthenticationTriggerArgs.
        Dim AuthArgs = CType(Args, AuthenticationTriggerArgs)
        ' The same handler serves login and logout: a login increments the server's user counter
        ' and anything else decrements it, and the credential-based Login also subscribes it to
        ' each context's UserLogout.
        If AuthArgs.IsLogin = True Then
            WebServer.UserCountCounter.Increment()
        Else
            WebServer.UserCountCounter.Decrement()
        End If
        AuthArgs = Nothing
    End Sub

    ''' <summary>
    ''' Обработчик создания кэша компонентов при инициализации рабочего стола
    ''' </summary>
    ''' <param name="Args">Параметры события</param>
    Private Shared Sub ComponentsFolderCacheInitialization(ByVal Args As TriggerArgs)
        Dim AuthArgs = CType(Args, AuthenticationTriggerArgs)
        If AuthArgs.IsLogin = True Then
            ' Builds the cache from the Components root folder of the user's own context and
            ' stores it under the key that ComponentsFolderCache reads.
            AuthArgs.UserContext.Session("ComponentFolderCache") = _
                New ComponentsFolderCache(AuthArgs.UserContext.Folders.RootFolder(Folder.SpecFolderType.Components))
        End If
        AuthArgs = Nothing
    End Sub

    ''' <summary>
    ''' Вход пользователя в систему под пользователем указанным в параметрах
    ''' </summary>
    ''' <param name="Identity">Данные пользователя (логин и пароль)</param>
    ''' <param name="UserCulture">Культура пользователя</param>
    ''' <returns>Контекст пользователя или Nothing</returns>
    Public Overloads Shared Function Login(ByVal Identity As ClaimsIdentity _
                                           , Optional ByVal UserCulture As CultureInfo = Nothing) As API.Context

        Dim Context As API.Context = Nothing

        ' A null identity is rejected before any claims are read.
        If Identity Is Nothing Then Throw New ArgumentNullException

        ' A Windows identity takes the impersonation branch, and any other ClaimsIdentity is read
        ' claim by claim.
        Dim WinIdentity As WindowsIdentity = TryCast(Identity, WindowsIdentity)
        If WinIdentity Is Nothing Then

            ' получаем данные о пользователе
            Dim AuthenticationMethod = ""
            Dim WinName = ""
            Dim UserSecret = ""
            Dim UserRealm = ""
            Dim UserToken = ""
            Dim SamlNameId = ""

            ' Claim types not listed are ignored, a repeated type keeps its last value, and
            ' missing claims leave empty strings; the windows, SAML password-transport and x509
            ' methods then prefer the upn claim, then realm plus name, then the name identifier as
            ' a UPN.
            For Each MyClaim In Identity.Claims
                Select Case MyClaim.Type

                    Case "http://schemas.microsoft.com/ws/2008/06/identity/claims/authenticationmethod"
                        AuthenticationMethod = MyClaim.Value

                    Case "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/name"
                        WinName = MyClaim.Value

                    Case "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/upn"
                        UserToken = MyClaim.Value

                    Case "http://schemas.vendor.example/ws/2015/identity/claims/realm"
                        UserRealm = MyClaim.Value

                    Case "http://schemas.vendor.example/ws/2015/identity/claims/secret"
                        UserSecret = MyClaim.Value

                    Case "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/nameidentifier"
                        SamlNameId = MyClaim.Value

                End Select
            Next

            ' ищем как нам авторизовать пользователя
            If AuthenticationMethod.Equals("http://schemas.microsoft.com/ws/2008/06/identity/authenticationmethod/windows", StringComparison.OrdinalIgnoreCase) OrElse
                AuthenticationMethod.Equals("urn:oasis:names:tc:SAML:2.0:ac:classes:PasswordProtectedTransport") OrElse
                AuthenticationMethod.Equals("http://schemas.microsoft.com/ws/2008/06/identity/authenticationmethod/x509", StringComparison.OrdinalIgnoreCase) Then ' Вход с помощью электронной подписи

                ' авторизация по токену домен-пользователя
                If String.IsNullOrEmpty(UserToken) = True Then

                    ' авторизация по доменной записи
                    If String.IsNullOrEmpty(UserRealm) = True Then

                        ' авторизация по windows логину
                        Context = LoginByUpn(SamlNameId, UserCulture)

                    Else

                        ' авторизация по доменному логину
                        Context = Login(UserRealm & "\" & WinName, UserSecret _
                                           , Authentication:=API.AuthenticationMethod.Windows, UserCulture:=UserCulture)

                    End If

                Else

                    ' авторизация по windows логину
                    Context = LoginByUpn(UserToken, UserCulture)

                End If

            ElseIf AuthenticationMethod.Equals("http://schemas.microsoft.com/ws/2008/06/identity/authenticationmethod/password", StringComparison.OrdinalIgnoreCase) Then ' вход в систему с помощью login и password

                ' авторизация возможна, по имени пользователя
                If String.IsNullOrEmpty(WinName) Then Throw New InvalidIdentityClaimsSetException

                ' A password login needs the name claim and sends it with the secret as Custom
                ' credentials; an empty secret is passed through as it is.
                Context = Login(WinName, UserSecret _
                                      , Authentication:=API.AuthenticationMethod.Custom, UserCulture:=UserCulture)

            ElseIf AuthenticationMethod.Equals("http://schemas.vendor.example/ws/2015/identity/authenticationmethod/novell", StringComparison.OrdinalIgnoreCase) Then

                ' авторизация возможна, по имени пользователя и домену
                If String.IsNullOrEmpty(WinName) OrElse String.IsNullOrEmpty(UserRealm) Then Throw New InvalidIdentityClaimsSetException

                ' The Novell login name joins name and realm with a dot, so name "user" and realm
                ' "org" give "user.org".
                Context = Login(WinName & "." & UserRealm, UserSecret _
                                      , Authentication:=API.AuthenticationMethod.Novell, UserCulture:=UserCulture)

            End If

        Else

            If WinIdentity.AuthenticationType.Equals("SSL/PCT") Then

                Dim NameParts = WinIdentity.Name.Split("\"c)
                Context = LoginByUpn(NameParts.ElementAt(1) & "@" & NameParts.ElementAt(0), UserCulture)
                NameParts = Nothing

            Else

                ' Any other Windows identity is impersonated only for the duration of the Auto
                ' login, with empty login and password.
                Using WinIdentity.Impersonate

                    Context = Login("", "" _
                                          , Authentication:=API.AuthenticationMethod.Auto, UserCulture:=UserCulture)

                End Using

            End If

        End If

        ' Every path that yields no context ends here, including an unrecognised authentication
        ' method, which sets no context at all.
        If Context Is Nothing Then Throw New LoginException

        Return Context

    End Function

    ''' <summary>
    ''' Runs inside a Deimpersonation scope, gets a Windows identity for the UPN through the S4U
    ''' client, impersonates it and performs an Auto login under it.
    ''' </summary>
    Private Shared Function LoginByUpn(ByVal Upn As String, ByVal UserCulture As CultureInfo) As API.Context
        Using New Deimpersonation

            Dim WinIdentity = WindowsTokenService.S4UClient.UpnLogon(Upn)
            If Not WinIdentity Is Nothing Then

                Using WinIdentity.Impersonate

                    ' сбрасываем основной пользователя на пользовательского impersonation-а

                    Dim oldPrincipal = Threading.Thread.CurrentPrincipal
                    Try
                        ' The thread principal is replaced by a role-less GenericPrincipal for the
                        ' impersonated identity, so code that reads Thread.CurrentPrincipal during
                        ' the login sees that account.
                        Threading.Thread.CurrentPrincipal = New GenericPrincipal(WindowsIdentity.GetCurrent, Nothing)

                        ' авторизация по windows логину

                        Return Login("", "", Authentication:=API.AuthenticationMethod.Auto, UserCulture:=UserCulture)

                    Finally

                        ' Restored in Finally, so the request thread keeps its original principal
                        ' even when the login throws.
                        Threading.Thread.CurrentPrincipal = oldPrincipal

                    End Try

                End Using

            End If

        End Using
        ' Reached only when UpnLogon returns Nothing, and the claims-based Login then raises
        ' LoginException.
        Return Nothing
    End Function

    ''' <summary>
    ''' Вход пользователя в систему в реальном времени
    ''' </summary>
    ''' <param name="UserLogin">Логин пользователя</param>
    ''' <param name="UserPassword">Пароль пользователя</param>
    ''' <param name="UserCulture">Культура пользователя</param>
    ''' <returns>Контекст пользователя, если вход успешен, в противном случае - Nothing</returns>
    Public Overloads Shared Function Login(Optional ByVal UserLogin As String = "", Optional ByVal UserPassword As String = "", _
        Optional ByVal Authentication As AuthenticationMethod = API.AuthenticationMethod.Auto, _
        Optional ByVal UserCulture As CultureInfo = Nothing) As API.Context

        ' The check trims and upper-cases the login, so " isbuildersystem " is rejected as well.
        If UserLogin.Trim.ToUpper = "ISBUILDERSYSTEM" Then Throw New ArgumentException(WebSession.L("USER_LOGIN_ISBUILDERSYSTEM_IS_NOT_BE_ALLOWED"), UserLogin)

        ' When both flags are set, the server licence named "SHAREPOINT" must be available, or the
        ' login fails before any credentials are sent.
        If IsMobile AndAlso IsWSS Then
            If Not API.Application.IsServerLicenseAvailable("SHAREPOINT") Then
                Throw New NoLicenseAvailable("SHAREPOINT")
            End If
        End If
        Dim AuthenticationCredentials As New AuthenticationCredentials
        AuthenticationCredentials.UserLogin = UserLogin
        AuthenticationCredentials.UserPassword = UserPassword
        AuthenticationCredentials.Authentication = Authentication
        ' The new context is bound to the current session ID with Desktop usage; when it is
        ' Nothing the method returns Nothing and skips all setup.
        Dim Context = API.Context.Login(SessionHelper.SessionID, AuthenticationCredentials, UserCulture, API.ContextUsage.Desktop)
        If Not Context Is Nothing Then
            ' The audit handler counted the sign-in (UserLogin); subscribing to this context's
            ' logout lets it take the count back when the user signs out.
            AddHandler Context.UserLogout, AddressOf LoginAuditHandler
            ' With no extensions loaded, the new context is logged out again before the exception,
            ' so the session does not keep a half-initialised login.
            If Extension.Extensions.Count = 0 Then
                Context.Logout()
                Throw New System.Exception(Localization.GetSiteResourceString("EXTENSIONS_NOT_FOUND"))
            End If
            'насколько я понял все настройки лучше использовать
            'в рамках контекста из AvailableObjectsSettings, 
            'а не из Setting у AccessRights
            'в последнем - просто хранятся текущие установки, записанные в файле
            'если у пользователя в настройках что-то изменилось - то в .Setting
            'просто изменения еще не попадали
            For Each ReferenceSettings As Settings.AvailableReference In Extension.AvailableObjectsSettings.References.Values
                ' References with access mode None are skipped; the rest get event execution (on
                ' unless HandleEvents is False), global locking and additional settings copied
                ' onto the context.
                If Not ReferenceSettings.AccessMode = Settings.ItemAccessMode.None Then
                    Context.References.ExecuteEvents(ReferenceSettings.Name) = ReferenceSettings.HandleEvents <> Settings.HandleEvents.False
                    Context.References.IsUseGlobalLock(ReferenceSettings.Name) = ReferenceSettings.IsUseGlobalLock
                    Context.References.IsAdditionalSettingsEnabled(ReferenceSettings.Name) = ReferenceSettings.IsAdditionalSettingsAvailable
                End If
            Next
            Dim userProfile As UserProfile = New UserProfile(Context.UserProfile)
            Context.Session("UserProfile") = userProfile
            ' Each enabled flag ORs its bit into CurrentPeriod.Application, so the bits add up;
            ' with Reference and Document enabled, both bits are set on top of any that were
            ' already present.
            If userProfile.ReferenceCurrentPeriodFilteringEnabled Then Context.CurrentPeriod.Application = Context.CurrentPeriod.Application Or CurrentPeriodApplication.Reference
            If userProfile.ReferenceRecordCurrentPeriodFilteringEnabled Then Context.CurrentPeriod.Application = Context.CurrentPeriod.Application Or CurrentPeriodApplication.ReferenceRecord
            If userProfile.CustomWorkCurrentPeriodFilteringEnabled Then Context.CurrentPeriod.Application = Context.CurrentPeriod.Application Or CurrentPeriodApplication.CustomWork
            If userProfile.DocumentCurrentPeriodFilteringEnabled Then Context.CurrentPeriod.Application = Context.CurrentPeriod.Application Or CurrentPeriodApplication.Document
            If userProfile.FolderCurrentPeriodFilteringEnabled Then Context.CurrentPeriod.Application = Context.CurrentPeriod.Application Or CurrentPeriodApplication.Folder
            ' Loads the saved folder model cache for this user; Logout saves it back with
            ' SaveFolderModelCache.
            Call ModelFactory.LoadFolderModelCache(Context.CurrentUser.ID)
            ' Removes any password kept in the ASP.NET session once the login has succeeded.
            SessionHelper.Session("Password") = Nothing
            'создаем папку для загрузки файлов
            CreateUserTempDirectory(Context)
        End If
        Return Context
    End Function
    ''' <summary>
    ''' Выход пользователя из системы
    ''' </summary>
    Public Shared Sub Logout()
        ' Temp files, the folder model cache and the profile's last objects are handled while the
        ' context is still live, and only then is it logged out and the session storage and cookie
        ' cleared.
        Dim CurrentContext As API.Context = Context
        If Not CurrentContext Is Nothing Then
            ClearUserTempDirectory(Context)
            Call ModelFactory.SaveFolderModelCache(CurrentContext.CurrentUser.ID)
            Profile.SyncLastObjectsToDB()
            CurrentContext.Logout()
            API.Application.SessionStorage.Clear(SessionHelper.SessionID)
            SessionHelper.EndSessionAndRemoveCookie()
        End If
    End Sub

    ''' <summary>
    ''' Осуществляет выставление текущей культуры пользователя
    ''' </summary>
    Public Shared Sub SetupLanguage()
        ' Both the formatting culture and the UI culture come from the context, so a context must
        ' be available or this throws.
        Threading.Thread.CurrentThread.CurrentCulture = Context.CurrentCultureInfo
        Threading.Thread.CurrentThread.CurrentUICulture = Context.CurrentCultureInfo
    End Sub
    ''' <summary>
    ''' Создает папку, в которую пользователь будет загружать файлы
    ''' </summary>
    ''' <param name="UserContext"></param>
    Public Shared Sub CreateUserTempDirectory(ByVal UserContext As API.Context)
        ' The folder is keyed by session ID under ~/users, so a later login in the same session
        ' empties the existing folder instead of creating a new one.
        Dim userDir As String = String.Format("~/users/{0}/", SessionHelper.SessionID)
        ' The directory checks and creation run inside a Deimpersonation scope, as in LoginByUpn
        ' and ClearDirectory.
        Using New Deimpersonation
            If Directory.Exists(HttpContext.Current.Request.MapPath(userDir)) Then
                ClearDirectory(HttpContext.Current.Request.MapPath(userDir))
            Else
                Directory.CreateDirectory(HttpContext.Current.Request.MapPath(userDir))
            End If
            ' The virtual path, not the mapped physical one, is stored on the context and in the
            ' session, and ClearUserTempDirectory maps it again.
            UserContext.TempDirectory = userDir
        End Using
        SessionHelper.Session("TempDirectory") = userDir
    End Sub
    ''' <summary>
    ''' Очищает временную папку пользователя
    ''' </summary>
    ''' <param name="UserContext">Контекст пользователя</param>
    Public Shared Sub ClearUserTempDirectory(ByVal UserContext As API.Context)
        ' Depends on the TempDirectory that CreateUserTempDirectory set on the context.
        ClearDirectory(HttpContext.Current.Request.MapPath(UserContext.TempDirectory))
    End Sub
    Private Shared Sub ClearDirectory(ByVal Path As String)
        'добавляем удаление директории пользователя
        Dim tempDirectoryInfo As New DirectoryInfo(Path)
        Try
            Using New Deimpersonation
                If tempDirectoryInfo.Exists Then
                    ' Files in every subdirectory are deleted but the folders stay; the first
                    ' failure is logged and stops the remaining deletions for this call.
                    For Each file As FileInfo In tempDirectoryInfo.GetFiles("*.*", SearchOption.AllDirectories)
                        file.Delete()
                    Next
                End If
            End Using
        Catch ex As Exception
            Log.LogException(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Помещает имя файла в список доступных для загрузки по сети и возвращает уникальный ID
    ''' </summary>
    ''' <param name="FileName">Имя файла вместе с путем</param>
    ''' <returns>ID файла</returns>
    ''' <remarks>Метод необходимо вызывать после записи файла в серверную ФС</remarks>
    Public Shared Function PutPrivateFileNameToSession(ByVal FileName As String) As String
        ' A new GUID string becomes the resource ID and is returned even when there is no context,
        ' in which case nothing is recorded.
        Dim ResourceID = Guid.NewGuid.ToString
        If IsContextAvailable Then
            Dim FilesDictionary = CType(Context.Session("PrivateFiles"), Concurrent.ConcurrentDictionary(Of String, String))
            ' The shared flag is switched atomically from False to True, and a new dictionary is
            ' stored only by the call that makes that switch and finds none in the session.
            If Not Threading.Interlocked.CompareExchange(IsPrivateDictionaryInitialized, True, False) AndAlso FilesDictionary Is Nothing Then
                Context.Session("PrivateFiles") = New Concurrent.ConcurrentDictionary(Of String, String)
                FilesDictionary = CType(Context.Session("PrivateFiles"), Concurrent.ConcurrentDictionary(Of String, String))
            End If

            FileName = FileName.Replace(HttpContext.Current.Request.ServerVariables("APPL_PHYSICAL_PATH"), String.Empty)
            ' Each call uses a fresh GUID key, so the same file name added twice gets two separate
            ' IDs.
            FilesDictionary.TryAdd(ResourceID, FileName)

            ' Writes the dictionary back under the same session key.
            Context.Session("PrivateFiles") = FilesDictionary
        End If
        Return ResourceID
    End Function

    ''' <summary>
    ''' One boxed Boolean shared by all sessions, held as Object so that Interlocked.CompareExchange
    ''' can swap it.
    ''' </summary>
    Private Shared IsPrivateDictionaryInitialized As Object = False
End Class

''' <remarks>Use <seealso cref="WebSession" /> instead</remarks>
<Obsolete("Используйте класс WebSession")>
Public Class WAAPIEntry
    Inherits WebSession
End Class
