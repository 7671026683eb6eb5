Imports System.Collections.Concurrent
Imports System.Globalization
Imports SBRSE.Server

Namespace API

    Public Class TriggerArgs
        Inherits EventArgs
    End Class

    ''' <summary>A user signed in (IsLogin) or out of the context.</summary>
    Public Class AuthenticationTriggerArgs
        Inherits TriggerArgs
        Public ReadOnly Property IsLogin As Boolean
        Public ReadOnly Property UserContext As Context

        Public Sub New(IsLogin As Boolean, UserContext As Context)
            Me.IsLogin = IsLogin
            Me.UserContext = UserContext
        End Sub
    End Class

    Public Delegate Sub TriggerHandler(Args As TriggerArgs)

    ''' <summary>
    ''' Credentials start empty with Auto authentication; Login reads all three.
    ''' </summary>
    Public Class AuthenticationCredentials
        Public Property UserLogin As String = ""
        Public Property UserPassword As String = ""
        Public Property Authentication As AuthenticationMethod = AuthenticationMethod.Auto
    End Class

    ''' <summary>
    ''' The context of one signed-in user in one session: the user, his culture and the
    ''' factories through which he reads and writes the server's objects.
    ''' </summary>
    Public Class Context

        Public Enum ResourceSources
            WebAccess = 0
            Server = 1
        End Enum

        ''' <summary>
        ''' Holds one context per session ID, shared across the application. Login replaces the
        ''' entry; Logout removes it only when it still points at that same context.
        ''' </summary>
        Private Shared ReadOnly FContexts As New ConcurrentDictionary(Of String, Context)

        ''' <summary>
        ''' UserLogin is shared and fires for every sign-in, while UserLogout belongs to each
        ''' context, so handlers must be attached per context.
        ''' </summary>
        Public Shared Event UserLogin As TriggerHandler
        Public Event UserLogout As TriggerHandler

        ''' <summary>
        ''' The string form of this ID is the owner name of every global lock the context takes;
        ''' Logout releases locks by comparing against it.
        ''' </summary>
        Private ReadOnly FID As Guid = Guid.NewGuid()
        Private ReadOnly FSessionID As String
        Private ReadOnly FUser As User
        Private ReadOnly FCulture As CultureInfo
        Private ReadOnly FSession As New ConcurrentDictionary(Of String, Object)
        Private ReadOnly FReferences As References
        Private ReadOnly FUsers As UserFactory
        Private FProfile As UserProfile
        Private FCurrentPeriod As UserCurrentPeriod

        Private Sub New(SessionID As String, UserRecord As ObjectData, Culture As CultureInfo)
            FSessionID = SessionID
            ' Without a culture, the context takes the application's default culture at the time
            ' it is made.
            FCulture = If(Culture, Application.DefaultCulture)
            FUsers = New UserFactory(Me)
            FReferences = New References(Me)
            FUser = New User(UserRecord, Me)
        End Sub

        ''' <summary>
        ''' Signs the user in for the session. The custom method (and Auto with a login) checks
        ''' the login and password against the users the server holds; other methods need a
        ''' Windows or directory account, which the server here has none of. Nothing when the
        ''' user is unknown, closed or the password is wrong.
        ''' </summary>
        Public Shared Function Login(SessionID As String, Credentials As AuthenticationCredentials, Culture As CultureInfo, Usage As ContextUsage) As Context
            Dim Store = Application.Store
            Dim UsersRef = Store.FindReference(SBRSE.Constants.UsersReference.REFERENCE_NAME)
            Dim Record As ObjectData = Nothing
            Select Case Credentials.Authentication
                Case AuthenticationMethod.Custom, AuthenticationMethod.Auto
                    ' The login is compared ignoring case, and the first matching user record is
                    ' taken. Any other authentication method leaves Record Nothing, so Login
                    ' returns Nothing.
                    Record = UsersRef.Records.FirstOrDefault(
                        Function(R) String.Equals(CStr(R.Value("Login")), Credentials.UserLogin, StringComparison.OrdinalIgnoreCase))
                    ' The password is compared exactly, case included, with a missing stored or
                    ' given password treated as "".
                    If Record IsNot Nothing AndAlso CStr(If(Record.Value("Password"), "")) <> If(Credentials.UserPassword, "") Then Record = Nothing
            End Select
            ' A closed user ("Y") or one with status "D" is refused the same way as an unknown
            ' one.
            If Record Is Nothing OrElse CStr(Record.Value("Closed")) = "Y" OrElse CStr(Record.Value("Status")) = "D" Then
                Return Nothing
            End If
            Dim Result As New Context(SessionID, Record, Culture)
            Dim Previous As Context = Nothing
            ' An earlier context of the same session is logged out first, releasing its locks and
            ' raising its UserLogout, before the new one is registered.
            If FContexts.TryRemove(SessionID, Previous) Then Previous.Logout()
            FContexts(SessionID) = Result
            RaiseEvent UserLogin(New AuthenticationTriggerArgs(True, Result))
            Return Result
        End Function

        ''' <summary>The context signed in for the session; Nothing when there is none.</summary>
        Public Shared Function Current(SessionID As String) As Context
            Dim Result As Context = Nothing
            ' A Nothing session ID returns Nothing without touching the dictionary, which does not
            ' accept a null key.
            If SessionID IsNot Nothing Then FContexts.TryGetValue(SessionID, Result)
            Return Result
        End Function

        Public Sub Logout()
            Dim Removed As Context = Nothing
            ' The entry is removed only when it is this context, so logging out a replaced context
            ' leaves a newer one for the session in place.
            If FContexts.TryGetValue(FSessionID, Removed) AndAlso Removed Is Me Then FContexts.TryRemove(FSessionID, Removed)
            ' The global locks of the context go with it, as the server releases a connection's locks.
            SyncLock Store
                ' Under the store's lock, every object and every reference record, and each of
                ' their versions, loses a global lock owned by this context. The versions are
                ' copied to a list before being changed.
                For Each Item In Store.Objects.Concat(Store.References.SelectMany(Function(R) R.Records))
                    If Item.GlobalLock IsNot Nothing AndAlso Item.GlobalLock.Owner = FID.ToString() Then Item.GlobalLock = Nothing
                    Item.Versions.Where(Function(V) V.GlobalLock IsNot Nothing AndAlso V.GlobalLock.Owner = FID.ToString()).ToList().ForEach(Sub(V) V.GlobalLock = Nothing)
                Next
            End SyncLock
            ' UserLogout is raised only after the locks are released, so handlers see them gone.
            RaiseEvent UserLogout(New AuthenticationTriggerArgs(False, Me))
        End Sub

        Friend ReadOnly Property Store As ServerStore
            Get
                Return Application.Store
            End Get
        End Property

        Public ReadOnly Property ID As Guid
            Get
                Return FID
            End Get
        End Property

        ''' <summary>
        ''' These values belong to this context alone, apart from Application.Session. A missing
        ''' name reads as Nothing.
        ''' </summary>
        Public Property Session(Name As String) As Object
            Get
                Dim Result As Object = Nothing
                FSession.TryGetValue(Name, Result)
                Return Result
            End Get
            Set(value As Object)
                FSession(Name) = value
            End Set
        End Property

        Public ReadOnly Property CurrentUser As User
            Get
                Return FUser
            End Get
        End Property

        Public ReadOnly Property CurrentCultureInfo As CultureInfo
            Get
                Return FCulture
            End Get
        End Property

        Public Property TempDirectory As String

        Public ReadOnly Property OrgName As String
            Get
                Return Store.System.OrgName
            End Get
        End Property

        Public ReadOnly Property SystemCode As String
            Get
                Return Application.SystemCode
            End Get
        End Property

        ''' <summary>A privilege of the user: V views every object, F has full access to every object.</summary>
        Private Function HasPrivilege(Code As String) As Boolean
            ' Privileges are single letters tested by substring, so "VF" grants both view and full
            ' access, and a missing value grants neither.
            Return CStr(If(FUser.FData.Value("Privileges"), "")).Contains(Code)
        End Function

        Public ReadOnly Property HasObjectViewAccess As Boolean
            Get
                Return HasPrivilege("V")
            End Get
        End Property

        Public ReadOnly Property HasObjectFullAccess As Boolean
            Get
                Return HasPrivilege("F")
            End Get
        End Property

        ''' <summary>
        ''' A localized string. WebAccess strings come from the site's localization, Server
        ''' strings from the server's; an unknown server string comes back as its key.
        ''' </summary>
        Public Function L(Key As String, Source As ResourceSources, ParamArray Args() As Object) As String
            Dim Text As String
            ' Whichever source supplies the text, String.Format runs only when arguments are
            ' given, so braces in unformatted text stay as they are.
            If Source = ResourceSources.WebAccess Then
                Text = Management.Localization.GetResourceString(Key)
            Else
                Text = Nothing
                SyncLock Store.Strings
                    ' An unknown server key comes back as the key itself, and then serves as the
                    ' format string when arguments are given.
                    If Not Store.Strings.TryGetValue(Key, Text) Then Text = Key
                End SyncLock
            End If
            Return If(Args IsNot Nothing AndAlso Args.Length > 0, String.Format(Text, Args), Text)
        End Function

        Public Function L(Key As String) As String
            ' Without a source, the key is looked up among the server's strings.
            Return L(Key, ResourceSources.Server)
        End Function

        Public Property SBConfiguration(Name As String, UserCode As String, Cached As Boolean) As String
            Get
                Return Application.SBConfiguration(Name, UserCode, Cached)
            End Get
            Set(value As String)
                Application.SBConfiguration(Name, UserCode, Cached) = value
            End Set
        End Property

        Public ReadOnly Property CurrentPeriod As UserCurrentPeriod
            Get
                ' The period is made on first use and then reused. Its first use also loads
                ' UserProfile.
                If FCurrentPeriod Is Nothing Then FCurrentPeriod = New UserCurrentPeriod(UserProfile)
                Return FCurrentPeriod
            End Get
        End Property

        Public ReadOnly Property UserProfile As UserProfile
            Get
                ' The profile is read from the store by the user's ID once, then kept for the life
                ' of the context.
                If FProfile Is Nothing Then FProfile = New UserProfile(Store.Profile(FUser.ID))
                Return FProfile
            End Get
        End Property

        Public ReadOnly Property Users As UserFactory
            Get
                Return FUsers
            End Get
        End Property

        Public ReadOnly Property References As References
            Get
                Return FReferences
            End Get
        End Property

        Public ReadOnly Property EDocuments As EDocumentFactory
            Get
                ' A new factory is made on every access, while Users and References are made once
                ' in the constructor and reused.
                Return New EDocumentFactory(Me)
            End Get
        End Property

        Public ReadOnly Property Folders As FolderFactory
            Get
                Return New FolderFactory(Me)
            End Get
        End Property

        Public ReadOnly Property Jobs As JobFactory
            Get
                Return New JobFactory(Me)
            End Get
        End Property

        Public ReadOnly Property Tasks As TaskFactory
            Get
                Return New TaskFactory(Me)
            End Get
        End Property

        Public ReadOnly Property Searches As SearchFactory
            Get
                Return New SearchFactory(Me)
            End Get
        End Property

        Public ReadOnly Property Scripts As ScriptFactory
            Get
                Return New ScriptFactory(Me)
            End Get
        End Property

        Public ReadOnly Property Wizards As WizardFactory
            Get
                Return New WizardFactory(Me)
            End Get
        End Property

        Public ReadOnly Property Reports As ReportFactory
            Get
                Return New ReportFactory(Me)
            End Get
        End Property

        ''' <summary>Who holds the global lock of the object, or of the document version with this ID.</summary>
        Public Function GetGlobalLockInfo(ID As Integer, Type As LockObjectType) As LockInfo
            If Type = LockObjectType.EDocumentVersion Then
                Dim Version As VersionData
                SyncLock Store
                    ' The version is searched across all objects' versions under the store's lock;
                    ' one not found throws NotFoundException.
                    Version = Store.Objects.SelectMany(Function(O) O.Versions).FirstOrDefault(Function(V) V.ID = ID)
                End SyncLock
                If Version Is Nothing Then Throw New Exceptions.NotFoundException("Version not found: " & ID)
                ' ObjectLock is given a getter and setter over the version's own GlobalLock, so it
                ' reads and writes the live value rather than a copy taken now.
                Return New LockInfo(New ObjectLock(Me, Function() Version.GlobalLock, Sub(L) Version.GlobalLock = L))
            End If
            ' Any other lock type is resolved through FindAny by the object ID, with the same
            ' getter and setter pattern.
            Dim Data = Store.FindAny(ID)
            If Data Is Nothing Then Throw New Exceptions.NotFoundException("Object not found: " & ID)
            Return New LockInfo(New ObjectLock(Me, Function() Data.GlobalLock, Sub(L) Data.GlobalLock = L))
        End Function

    End Class

    ''' <summary>The user's current period, from his profile: sliding over the last days, or fixed.</summary>
    Public Class UserCurrentPeriod
        Private ReadOnly FProfile As UserProfile

        Friend Sub New(Profile As UserProfile)
            FProfile = Profile
        End Sub

        Public Property Application As CurrentPeriodApplication

        Public ReadOnly Property Type As UserCurrentPeriodType
            Get
                ' The period is sliding when the profile has no CurrentPeriod_Start, and fixed
                ' otherwise.
                Return If(String.IsNullOrEmpty(FProfile.Settings("CurrentPeriod_Start")), UserCurrentPeriodType.SlidingPeriod, UserCurrentPeriodType.FixedPeriod)
            End Get
        End Property

        Public ReadOnly Property SlidingPeriodDays As Integer
            Get
                Dim Days As Integer
                ' Without a setting, or with one that is not a whole number, a sliding period
                ' covers 30 days.
                Return If(Integer.TryParse(FProfile.Settings("CurrentPeriod_Days"), Days), Days, 30)
            End Get
        End Property

        Public ReadOnly Property Period As SBRSE.DesignPatterns.DatePeriod
            Get
                If Type = UserCurrentPeriodType.SlidingPeriod Then
                    ' Runs from today minus the days up to today; 30 days gives a start exactly 30
                    ' days before today.
                    Return New SBRSE.DesignPatterns.DatePeriod(Date.Today.AddDays(-SlidingPeriodDays), Date.Today)
                End If
                Return New SBRSE.DesignPatterns.DatePeriod(BaseDataObject.DateValue(FProfile.Settings("CurrentPeriod_Start")),
                                                           BaseDataObject.DateValue(FProfile.Settings("CurrentPeriod_Finish")))
            End Get
        End Property

        ''' <summary>The days the period spans.</summary>
        Public ReadOnly Property Length As Integer
            Get
                With Period
                    ' Both ends count, so a 30-day sliding period has a Length of 31, and a fixed
                    ' period starting and ending on one date has 1.
                    Return CInt((.Finish - .Start).TotalDays) + 1
                End With
            End Get
        End Property
    End Class

End Namespace
