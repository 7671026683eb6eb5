Imports System.IO
Imports System.Reflection
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Management
Imports Xunit
Imports Op = TelreLor.WebAccess.UserOperationToken.OperationCode
Imports SH = TelreLor.WebAccess.SessionHelper

''' <summary>A further request inside a test body.</summary>
Public Module Requests
    ''' <summary>
    ''' Replaces HttpContext.Current with a new request carrying the given cookies, headers and
    ''' remote address, runs the body, and puts the outer context back even if the body throws, so
    ''' one test can act as several requests.
    ''' </summary>
    Public Sub InRequest(Cookies As String, Body As Action, Optional Headers As String = "", Optional Address As String = "127.0.0.1")
        Dim Outer = HttpContext.Current
        Try
            ' AddressedRequest differs from TestRequest only in the remote address it reports.
            HttpContext.Current = New HttpContext(New AddressedRequest(Cookies, Headers, Address))
            Body()
        Finally
            HttpContext.Current = Outer
        End Try
    End Sub

    ''' <summary>A further request in the seeded user's own session, signed in.</summary>
    Public Sub AsUser(Login As String, Password As String, Body As Action)
        ' The login's own session cookie lets SignIn find the context left by an earlier request,
        ' so it logs in only the first time.
        InRequest(TestUser.SessionCookie(Login), Sub()
            TestUser.SignIn(Login, Password)
            Body()
        End Sub)
    End Sub

    Private Class AddressedRequest
        Inherits TestRequest
        Private ReadOnly FAddress As String
        Public Sub New(Cookies As String, Headers As String, Address As String)
            MyBase.New("default.aspx", "", New StringWriter(), Cookies, Headers)
            FAddress = Address
        End Sub
        Public Overrides Function GetRemoteAddress() As String
            Return FAddress
        End Function
    End Class
End Module

''' <summary>The web-service base, opened for the tests.</summary>
Public Class TestService
    Inherits WebAccessService
    ''' <summary>
    ''' Each member below only forwards to a protected member of WebAccessService, which lets the
    ''' tests call them directly.
    ''' </summary>
    Public Sub Prepare(Operation As Op, ParamArray Params As Object())
        PrepareService(Operation, Params)
    End Sub
    Public Function Ctx(Optional ThrowException As Boolean = True) As API.Context
        Return UserContext(ThrowException)
    End Function
    Public Function Profile() As UserProfile
        Return UserProfile
    End Function
    Public Function Docs() As API.EDocumentFactory
        Return EDocuments
    End Function
    Public Function Ref(Name As String) As API.Reference
        Return Reference(Name)
    End Function
    Public Sub Language()
        SetupLanguage()
    End Sub
End Class

Public Class SessionTests

    ''' <summary>
    ''' Values obtained inside one InRequest lambda are needed in the next, so they are kept in
    ''' shared fields that each test overwrites.
    ''' </summary>
    Private Shared Issued, Token As String

    <Fact>
    Public Sub SessionCookieIsIssuedOrKeptAndTheSessionHoldsItsValues()
        Site.Run(Sub()
            ' With no cookie, AssignSessionId issues a new GUID as the WAUID cookie; the next
            ' request sends it back, gets no new cookie and keeps the same SessionID.
            InRequest("", Sub()
                SH.AssignSessionId()
                Issued = HttpContext.Current.Response.Cookies("WAUID").Value
                Assert.True(Guid.TryParse(Issued, Nothing))
            End Sub)
            InRequest("WAUID=" & Issued, Sub()
                SH.AssignSessionId()
                Assert.DoesNotContain("WAUID", HttpContext.Current.Response.Cookies.AllKeys)
                Assert.Equal(Issued, SH.SessionID)
                ' The session value and the device flags outlive the request: the next request
                ' with the same cookie reads them back, while another cookie sees neither.
                SH.Session("Basket") = "apples"
                Utils.IsMobile = True
                Utils.IsTouch = True
            End Sub)
            InRequest("WAUID=" & Issued, Sub()
                Assert.Equal("apples", SH.Session("Basket"))
                Assert.True(Utils.IsMobile AndAlso Utils.IsTouch)
                ' Only IsMobile and IsTouch were set, so the other device flags stay False.
                Assert.False(Utils.IsTablet OrElse Utils.IsSmartphone OrElse Utils.IsIEMobile)
            End Sub)
            InRequest("WAUID=another-session", Sub() Assert.False(Utils.IsMobile OrElse SH.Session("Basket") IsNot Nothing))
            ' A signed-in user back without the cookie, with a new identity object, gets his session again.
            Dim Visitor = Sub() HttpContext.Current.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity("visitor"), Nothing)
            InRequest("", Sub()
                Visitor()
                SH.AssignSessionId()
                Issued = SH.SessionID
            End Sub)
            InRequest("", Sub()
                Visitor()
                Assert.Equal(Issued, SH.SessionID)
            End Sub)
        End Sub)
    End Sub

    <Fact>
    Public Sub TokensStandForTheirSessionUntilReleasedOrSwept()
        Site.Run(Sub()
            ' AcquireToken ties a token to the current session, an operation and its arguments; a
            ' later request carrying only WAOPTOKEN resolves back to that session.
            InRequest("WAUID=token-session", Sub() Token = SH.AcquireToken(Op.DownloadDocumentBody, 2001))
            InRequest("WAOPTOKEN=" & Token, Sub()
                Assert.Equal("token-session", SH.SessionID)
                Assert.True(SH.TokenKeepAlive(Token))
                ' Moving the last access back by the whole lifetime makes the timer sweep drop the
                ' token, after which OperationToken is Nothing and TokenKeepAlive returns False.
                SH.OperationToken.LastAccessTime = Date.Now.AddMinutes(-SH.TokenLifeTimeMins)
                SH.UpdateTokensByTimer()
                Assert.Null(SH.OperationToken)
                Assert.False(SH.TokenKeepAlive(Token))
            End Sub)
            InRequest("WAUID=token-session", Sub() Token = SH.AcquireToken(Op.LockVersion, 2001, 1))
            InRequest("WAOPTOKEN=" & Token, Sub()
                ' A fresh token survives the sweep; ReleaseToken ends it at once, and the request
                ' then resolves to no session, so SessionID is empty.
                SH.UpdateTokensByTimer()
                Assert.Equal("token-session", SH.SessionID)
                SH.ReleaseToken(Token)
                Assert.Equal("", SH.SessionID)
            End Sub)
        End Sub)
    End Sub

    <Fact>
    Public Sub PrepareServiceAcceptsOnlyTheTokensAddressOperationAndArguments()
        Site.Run(Sub()
            ' The token is issued from the address ::1 for a mask that combines upload and lock.
            InRequest("WAUID=prepare-session", Sub() Token = SH.AcquireToken(Op.UploadDocumentBody Or Op.LockVersion, 2002, "v1"), Address:="::1")
            InRequest("WAOPTOKEN=" & Token, Sub()
                Dim Service As New TestService
                ' The same upload with the same arguments is accepted, and so is Undefined; a
                ' different document ID, an operation outside the mask or a missing argument is
                ' refused.
                Service.Prepare(Op.UploadDocumentBody, 2002, "v1")
                Service.Prepare(Op.Undefined, 1)
                Assert.Throws(Of InvalidTokenException)(Sub() Service.Prepare(Op.UploadDocumentBody, 2003, "v1"))
                Assert.Throws(Of InvalidTokenException)(Sub() Service.Prepare(Op.DownloadDocumentBody, 2002, "v1"))
                Assert.Throws(Of InvalidTokenException)(Sub() Service.Prepare(Op.UploadDocumentBody, 2002))
            End Sub)
            ' The same token sent from another address is refused.
            InRequest("WAOPTOKEN=" & Token, Sub() Assert.Throws(Of InvalidTokenException)(
                Sub() Call New TestService().Prepare(Op.UploadDocumentBody, 2002, "v1")), Address:="10.0.0.9")
        End Sub)
    End Sub

    <Fact>
    Public Sub TheFirstRequestsSessionKeepsItsSignInUntilTheSessionEnds()
        Site.Run(Sub()
            ' Users counts signed-in users; it must go up by one with the login and come back down
            ' once the session ends.
            Dim Users = WebServer.UserCountCounter, Count = Users.Value, First As String = Nothing
            InRequest("", Sub()
                SH.AssignSessionId()
                WebSession.Login("jdoe", "secret", API.AuthenticationMethod.Custom)
                First = HttpContext.Current.Response.Cookies("WAUID").Value
            End Sub)
            ' A second request without a cookie gets a new session, which has no context, because
            ' the sign-in belongs to the first session only.
            InRequest("", Sub()
                SH.AssignSessionId()
                Assert.Null(WebSession.Context)
            End Sub)
            InRequest("WAUID=" & First, Sub()
                Assert.Equal(102, WebSession.Context.CurrentUser.ID)
                SH.Session("Basket") = "apples"
            End Sub)
            Assert.Equal(Count + 1, Users.Value)
            ' Ended as the idle sweep ends it, with no HttpContext.
            Dim Outer = HttpContext.Current
            HttpContext.Current = Nothing
            Try
                ' EndSession is private, so it is invoked by reflection; afterwards the same
                ' cookie finds neither the context nor the stored value, and the user count is
                ' back where it started.
                GetType(SessionHelper).GetMethod("EndSession", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {First, Nothing, True})
            Finally
                HttpContext.Current = Outer
            End Try
            InRequest("WAUID=" & First, Sub()
                SH.AssignSessionId()
                Assert.Null(WebSession.Context)
                Assert.Null(SH.Session("Basket"))
            End Sub)
            Assert.Equal(Count, Users.Value)
        End Sub)
    End Sub

    ''' <summary>
    ''' Ended collects the IDs passed to OnSessionEnd; other sessions may end in the same sweep, so
    ''' the assertions use Contains rather than an exact list.
    ''' </summary>
    Private Shared ReadOnly Ended As New List(Of String)

    Private Shared Sub OnEnd(Context As HttpContext, SessionID As String)
        Ended.Add(SessionID)
    End Sub

    <Fact>
    Public Sub TheSessionTimerEndsTheIdleSessionsOnly()
        Site.Run(Sub()
            InRequest("WAUID=idle-session", Sub() SH.AssignSessionId())
            InRequest("WAUID=busy-session", Sub()
                SH.AssignSessionId()
                ' The Busy value is what is expected to keep this session from being ended by the
                ' timer.
                SH.Session("Busy") = True
            End Sub)
            ' The handler is removed in the Finally so that sessions ended later do not add to
            ' Ended.
            AddHandler SH.OnSessionEnd, AddressOf OnEnd
            Try
                ' EndAllSessionsByTimer is private and shared, so it is invoked by reflection with
                ' two Nothing arguments.
                GetType(SessionHelper).GetMethod("EndAllSessionsByTimer", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {Nothing, Nothing})
            Finally
                RemoveHandler SH.OnSessionEnd, AddressOf OnEnd
            End Try
            Assert.Contains("idle-session", Ended)
            Assert.DoesNotContain("busy-session", Ended)
        End Sub)
    End Sub

End Class
