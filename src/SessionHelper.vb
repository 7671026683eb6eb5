' Tracks web user sessions and short-lived operation tokens in process-wide concurrent maps, and
' expires both with two timers. A request's session ID is looked for first in a cookie, then in
' the map keyed by the authenticated identity name, and last in the session ID stored on the
' operation token named by a second cookie. AssignSessionId issues a new GUID when none is found,
' stores it in the cookie and the identity map, and raises OnSessionStart once per registered ID.
' EndSession raises OnSessionEnd and drops the ID. RunTimer must be called to set both limits and
' start the expiry sweeps.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Collections.Concurrent
Imports System.Timers
Imports TelreLor.WebAccess.API

Public Class SessionHelper
    ''' <summary>
    ''' Minutes of inactivity after which the timer sweep ends a session; zero until RunTimer sets
    ''' it.
    ''' </summary>
    Public Shared SessionTimeout As Integer
    Public Shared TokenLifeTimeMins As Integer

    Public Shared Event OnSessionStart(ByVal HttpContext As HttpContext, ByVal SessionID As String)
    Public Shared Event OnSessionEnd(ByVal HttpContext As HttpContext, ByVal SessionID As String)

    ''' <summary>
    ''' Registered session IDs mapped to when they were added; expiry is judged by last access from
    ''' Application.SessionStorage, not by this time.
    ''' </summary>
    Private Shared FSessionIDs As ConcurrentDictionary(Of String, DateTime) = New ConcurrentDictionary(Of String, DateTime)
    ''' <summary>
    ''' Operation tokens keyed by their GUID string; the operation-token cookie value is looked up
    ''' here.
    ''' </summary>
    Private Shared FTokensByID As ConcurrentDictionary(Of String, UserOperationToken) = New ConcurrentDictionary(Of String, UserOperationToken)
    ''' <summary>
    ''' Keyed by the authenticated identity's name, so a later request of the same user finds its
    ''' entry whatever identity object it carries, and no two users share one.
    ''' </summary>
    Private Shared FSessionIDsByIdentityName As ConcurrentDictionary(Of String, String) = New ConcurrentDictionary(Of String, String)
    Private Shared FSessionEndTimer As Timers.Timer = New Timers.Timer()
    Private Shared FTokenUpdateTimer As Timers.Timer = New Timers.Timer()

    Public Shared ReadOnly Property SessionID As String
        Get
            Dim Result As String = String.Empty
            Try
                If IsHttpContextAvailable AndAlso HttpContext.Current.Request IsNot Nothing Then
                    Dim cookie As HttpCookie = HttpContext.Current.Request.Cookies(Constants.COOKIE_WEB_ACCESS_USER_UID)
                    If cookie IsNot Nothing Then
                        Result = cookie.Value
                    ElseIf IsUserIndentityAvailable AndAlso HttpContext.Current.User.Identity.IsAuthenticated Then
                        ' With no cookie, an authenticated user reuses the ID already mapped to
                        ' its name, and the cookie is re-sent so later requests take the cookie
                        ' path.
                        Dim sessionIDFound As Boolean = FSessionIDsByIdentityName.TryGetValue(HttpContext.Current.User.Identity.Name, Result)
                        If sessionIDFound Then
                            AddSessionIdToCookie(Result)
                        Else
                            ' TryGetValue leaves Nothing on a miss; resetting to empty keeps the
                            ' property's result a string when nothing matched.
                            Result = String.Empty
                        End If
                    End If
                End If
            Catch hex As HttpException
            End Try

            ' This fallback also runs after an HttpException above, so a token cookie can still
            ' supply the ID.
            If String.IsNullOrEmpty(Result) Then
                Dim operationToken As UserOperationToken = SessionHelper.OperationToken
                If operationToken IsNot Nothing Then
                    Result = operationToken.UserSessionID
                End If
            End If

            Return Result
        End Get
    End Property

    Public Shared ReadOnly Property OperationToken As UserOperationToken
        Get
            Dim Result As UserOperationToken = Nothing
            Try
                If IsHttpContextAvailable AndAlso HttpContext.Current.Request IsNot Nothing Then
                    Dim cookie As HttpCookie = HttpContext.Current.Request.Cookies(Constants.COOKIE_WEB_ACCESS_USER_OPTOKEN)
                    If cookie IsNot Nothing Then
                        ' An unknown or released token ID leaves Result Nothing.
                        FTokensByID.TryGetValue(cookie.Value, Result)
                    End If
                End If
            Catch hex As HttpException
                Return Result
            End Try

            Return Result
        End Get
    End Property

    Public Shared Property Session(ByVal Name As String, Optional ByVal SessionID As String = Nothing) As Object
        Get
            ' Passing Nothing uses the current request's ID, which is empty if none has been
            ' assigned yet.
            Dim _SessionID As String = If(SessionID Is Nothing, SessionHelper.SessionID, SessionID)
            Return Application.Session(_SessionID, Name)
        End Get
        Set(ByVal value As Object)
            Dim _SessionID As String = If(SessionID Is Nothing, SessionHelper.SessionID, SessionID)
            Application.Session(_SessionID, Name) = value
        End Set
    End Property

    Private Shared ReadOnly Property IsHttpContextAvailable As Boolean
        Get
            Return HttpContext.Current IsNot Nothing
        End Get
    End Property

    Private Shared ReadOnly Property IsUserIndentityAvailable As Boolean
        Get
            Return HttpContext.Current IsNot Nothing AndAlso
                HttpContext.Current.User IsNot Nothing AndAlso
                HttpContext.Current.User.Identity IsNot Nothing
        End Get
    End Property

    Public Shared Sub RunTimer(ByVal _SessionTimeout As Integer, ByVal _TokenLifeTime As Integer)
        SessionTimeout = _SessionTimeout
        TokenLifeTimeMins = _TokenLifeTime

        ' Minutes are converted to milliseconds: a 20-minute lifetime gives an interval of
        ' 1,200,000 ms, and the sweep runs once per interval.
        FTokenUpdateTimer.Interval = TokenLifeTimeMins * 60000
        FTokenUpdateTimer.Enabled = True
        FTokenUpdateTimer.AutoReset = True
        AddHandler FTokenUpdateTimer.Elapsed, AddressOf UpdateTokensByTimer
        FTokenUpdateTimer.Start()


        ' Same conversion for sessions: a timeout of 30 gives 1,800,000 ms between sweeps.
        FSessionEndTimer.Interval = _SessionTimeout * 60000 'In Milliseconds
        FSessionEndTimer.Enabled = True
        FSessionEndTimer.AutoReset = True
        AddHandler FSessionEndTimer.Elapsed, AddressOf EndAllSessionsByTimer
        FSessionEndTimer.Start()
    End Sub

    <Obsolete()>
    Public Shared Sub GenerateSessionIDIfNotExist()
        AssignSessionId()
    End Sub

    Public Shared Sub AssignSessionId()
        ' Reading SessionID may already find an ID; a new GUID is issued only when every lookup is
        ' empty and a request and response exist to carry the cookie.
        Dim _SessionID As String = SessionID
        If String.IsNullOrEmpty(_SessionID) AndAlso IsHttpContextAvailable AndAlso HttpContext.Current.Request IsNot Nothing AndAlso HttpContext.Current.Response IsNot Nothing Then
            _SessionID = Guid.NewGuid.ToString
            AddSessionIdToCookie(_SessionID)
            If IsUserIndentityAvailable AndAlso HttpContext.Current.User.Identity.IsAuthenticated Then
                ' The user's name now maps to this ID, replacing any earlier one, so a later
                ' request without the cookie recovers it.
                FSessionIDsByIdentityName.AddOrUpdate(HttpContext.Current.User.Identity.Name, _SessionID, Function(Key As String, OldId As String) _SessionID)
            End If
        End If
        ' An ID that is not registered, such as one ended by a sweep while its cookie remains, is
        ' registered again and raises OnSessionStart again.
        If Not String.IsNullOrEmpty(_SessionID) AndAlso Not FSessionIDs.ContainsKey(_SessionID) Then

            ' Only the request whose add succeeds starts the session.
            If FSessionIDs.TryAdd(_SessionID, DateTime.Now) Then
                RaiseEvent OnSessionStart(HttpContext.Current, _SessionID)
            End If
        End If
    End Sub

    Private Shared Sub AddSessionIdToCookie(ByVal Id As Object)
        Dim id_cookie As New HttpCookie(Constants.COOKIE_WEB_ACCESS_USER_UID, Id)
        ' HttpOnly keeps the session ID cookie out of reach of page script.
        id_cookie.HttpOnly = True
        HttpContext.Current.Response.Cookies.Add(id_cookie)
        ' The issuing request reads its own new ID too (Mono does not copy response cookies to the request).
        HttpContext.Current.Request.Cookies.Set(id_cookie)
    End Sub

    Public Shared Sub EndSessionAndRemoveCookie()
        If IsHttpContextAvailable Then
            ' Passing the current context lets EndSession drop the current user's identity-map
            ' entry.
            EndSession(SessionID, HttpContext.Current)

            Dim id_cookie As New HttpCookie(Constants.COOKIE_WEB_ACCESS_USER_UID)
            ' A past expiry date makes the browser delete the cookie; no value is needed.
            id_cookie.Expires = DateTime.Now.AddDays(-1)
            HttpContext.Current.Response.Cookies.Add(id_cookie)
        End If
    End Sub

    Public Shared Sub EndAllSessions()
        For Each kvp As KeyValuePair(Of String, DateTime) In FSessionIDs.ToArray()
            ' Passing False skips the per-session identity-map removal, since the map is cleared
            ' in one step below; handlers receive no HttpContext here.
            EndSession(kvp.Key, Nothing, False)
        Next
        FSessionIDsByIdentityName.Clear()
    End Sub

    Private Shared Sub EndAllSessionsByTimer(ByVal source As Object, ByVal e As ElapsedEventArgs)
        For Each kvp As KeyValuePair(Of String, DateTime) In FSessionIDs.ToArray()
            ' ToArray takes a snapshot, so sessions ended inside the loop do not disturb the
            ' enumeration.
            If DateDiff(DateInterval.Minute, Application.SessionStorage.GetLastAccess(kvp.Key), DateTime.Now) >= SessionTimeout Then
                EndSession(kvp.Key)
            End If
        Next
    End Sub

    Private Shared Sub EndSession(ByVal Id As String, Optional ByVal HttpContext As HttpContext = Nothing, Optional ByVal RemoveFromIdentityMap As Boolean = True)
        Dim v As DateTime = New DateTime()

        ' The event is raised before removal, so handlers still find the ID registered.
        RaiseEvent OnSessionEnd(HttpContext, Id)

        FSessionIDs.TryRemove(Id, v)

        If (RemoveFromIdentityMap AndAlso IsUserIndentityAvailable AndAlso System.Web.HttpContext.Current.User.Identity.IsAuthenticated) Then
            ' Removes the entry for the current request's user name; the second argument only
            ' receives the removed value.
            FSessionIDsByIdentityName.TryRemove(System.Web.HttpContext.Current.User.Identity.Name, Id)
        End If
    End Sub

    Public Shared Function AcquireToken(ByVal Operation As UserOperationToken.OperationCode, ByVal ParamArray Parameters() As Object) As String
        ' Parameters are stored as their string forms, and the token is tied to the current
        ' request's session ID.
        Return GenerateUserToken(SessionID, Operation, Parameters.Select(Function(P As Object) P.ToString()).ToArray)
    End Function

    Public Shared Sub ReleaseToken(ByVal TokenID As String)
        Dim v As UserOperationToken = Nothing
        FTokensByID.TryRemove(TokenID, v)
    End Sub

    Public Shared Function GenerateUserToken(ByVal SessionID As String, ByVal Operation As UserOperationToken.OperationCode, ByVal Parameters() As Object) As String
        ' The token records the client's host address, so a current request is needed.
        Dim NewToken As UserOperationToken = New UserOperationToken(HttpContext.Current.Request.UserHostAddress())
        NewToken.OpCode = Operation
        NewToken.OpParams = Parameters
        NewToken.UserSessionID = SessionID
        NewToken.LastAccessTime = DateTime.Now

        Dim NewTokenIDStr As String
        ' Retries until a GUID is added as a key no other token holds.
        Do
            NewTokenIDStr = Guid.NewGuid.ToString()
        Loop While Not FTokensByID.TryAdd(NewTokenIDStr, NewToken)
        Return NewTokenIDStr
    End Function

    Public Shared Sub UpdateTokensByTimer()
        For Each kvp As KeyValuePair(Of String, UserOperationToken) In FTokensByID.ToArray()
            ' TokenKeepAlive refreshes LastAccessTime, so only tokens idle for at least
            ' TokenLifeTimeMins minutes are released.
            If DateDiff(DateInterval.Minute, kvp.Value.LastAccessTime, DateTime.Now) >= TokenLifeTimeMins Then
                ReleaseToken(kvp.Key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False for an unknown or already released token, letting the caller see that it
    ''' expired.
    ''' </summary>
    Public Shared Function TokenKeepAlive(ByVal TokenID As String) As Boolean
        Dim Token As UserOperationToken = Nothing
        If FTokensByID.TryGetValue(TokenID, Token) Then
            Token.LastAccessTime = DateTime.Now
            Return True
        End If
        Return False
    End Function

End Class
