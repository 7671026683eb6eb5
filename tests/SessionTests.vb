Imports System.IO
Imports System.Reflection
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Management
Imports Xunit
Imports Op = TelreLor.WebAccess.UserOperationToken.OperationCode

''' <summary>Further requests inside a test body, each with a context of its own.</summary>
Public Module Requests
    Public Sub InRequest(Cookies As String, Body As Action, Optional Query As String = "", Optional Headers As String = "",
                         Optional Address As String = "127.0.0.1")
        Dim Outer = HttpContext.Current
        Try
            HttpContext.Current = New HttpContext(New AddressedRequest(Query, Cookies, Headers, Address))
            Body()
        Finally
            HttpContext.Current = Outer
        End Try
    End Sub

    Private Class AddressedRequest
        Inherits TestRequest
        Private ReadOnly FAddress As String
        Public Sub New(Query As String, Cookies As String, Headers As String, Address As String)
            MyBase.New("default.aspx", Query, New StringWriter(), Cookies, Headers)
            FAddress = Address
        End Sub
        Public Overrides Function GetRemoteAddress() As String
            Return FAddress
        End Function
    End Class
End Module

''' <summary>The web-service base, with its protected members opened for the tests.</summary>
Public Class TestService
    Inherits WebAccessService
    Public Sub Prepare(Operation As Op, ParamArray Params As Object())
        PrepareService(Operation, Params)
    End Sub
    Public Function Ctx(Optional ThrowException As Boolean = True) As API.Context
        Return UserContext(ThrowException)
    End Function
    Public ReadOnly Property Profile As UserProfile
        Get
            Return UserProfile
        End Get
    End Property
    Public ReadOnly Property Docs As API.EDocumentFactory
        Get
            Return EDocuments
        End Get
    End Property
    Public ReadOnly Property Ref(Name As String) As API.Reference
        Get
            Return Reference(Name)
        End Get
    End Property
    Public Sub Language()
        SetupLanguage()
    End Sub
End Class

Public Class SessionTests

    Private Shared Issued As String

    <Fact>
    Public Sub ARequestGetsASessionCookieOrKeepsItsOwnAndTheSessionHoldsItsValues()
        Site.Run(
            Sub()
                InRequest("", Sub()
                                  SessionHelper.AssignSessionId()
                                  Issued = HttpContext.Current.Response.Cookies("WAUID").Value
                                  Assert.True(Guid.TryParse(Issued, Nothing))
                              End Sub)
                InRequest("WAUID=" & Issued, Sub()
                                                 SessionHelper.AssignSessionId()
                                                 Assert.DoesNotContain("WAUID", HttpContext.Current.Response.Cookies.AllKeys)
                                                 Assert.Equal(Issued, SessionHelper.SessionID)
                                                 SessionHelper.Session("Basket") = "apples"
                                                 Utils.IsMobile = True
                                                 Utils.IsTouch = True
                                             End Sub)
                InRequest("WAUID=" & Issued, Sub()
                                                 Assert.Equal("apples", SessionHelper.Session("Basket"))
                                                 Assert.True(Utils.IsMobile AndAlso Utils.IsTouch)
                                                 Assert.False(Utils.IsTablet OrElse Utils.IsSmartphone OrElse Utils.IsIEMobile)
                                             End Sub)
                InRequest("WAUID=another-session", Sub()
                                                       Assert.Null(SessionHelper.Session("Basket"))
                                                       Assert.False(Utils.IsMobile)
                                                   End Sub)
            End Sub)
    End Sub

    Private Shared Token As String

    <Fact>
    Public Sub OperationTokensStandForTheirSessionUntilReleasedOrSwept()
        Site.Run(
            Sub()
                InRequest("WAUID=token-session", Sub() Token = SessionHelper.AcquireToken(Op.DownloadDocumentBody, 2001))
                InRequest("WAOPTOKEN=" & Token,
                          Sub()
                              Assert.Equal("token-session", SessionHelper.SessionID)
                              Assert.True(SessionHelper.TokenKeepAlive(Token))
                              SessionHelper.OperationToken.LastAccessTime = Date.Now.AddMinutes(-SessionHelper.TokenLifeTimeMins)
                              SessionHelper.UpdateTokensByTimer()
                              Assert.Null(SessionHelper.OperationToken)
                              Assert.False(SessionHelper.TokenKeepAlive(Token))
                          End Sub)
                InRequest("WAUID=token-session", Sub() Token = SessionHelper.AcquireToken(Op.LockVersion, 2001, 1))
                InRequest("WAOPTOKEN=" & Token,
                          Sub()
                              SessionHelper.UpdateTokensByTimer()
                              Assert.NotNull(SessionHelper.OperationToken)
                              SessionHelper.ReleaseToken(Token)
                              Assert.Null(SessionHelper.OperationToken)
                              Assert.Equal("", SessionHelper.SessionID)
                          End Sub)
            End Sub)
    End Sub

    <Fact>
    Public Sub PrepareServiceAcceptsOnlyTheTokensOperationAndParameters()
        Site.Run(
            Sub()
                InRequest("WAUID=prepare-session", Sub() Token = SessionHelper.AcquireToken(Op.UploadDocumentBody Or Op.LockVersion, 2002, "v1"), Address:="::1")
                InRequest("WAOPTOKEN=" & Token,
                          Sub()
                              Dim Service As New TestService
                              Service.Prepare(Op.UploadDocumentBody, 2002, "v1")
                              Service.Prepare(Op.Undefined, 1)
                              Assert.Throws(Of InvalidTokenException)(Sub() Service.Prepare(Op.UploadDocumentBody, 2003, "v1"))
                              Assert.Throws(Of InvalidTokenException)(Sub() Service.Prepare(Op.DownloadDocumentBody, 2002, "v1"))
                              Assert.Throws(Of InvalidTokenException)(Sub() Service.Prepare(Op.UploadDocumentBody, 2002))
                          End Sub)
                InRequest("WAOPTOKEN=" & Token, Sub() Assert.Throws(Of InvalidTokenException)(Sub() Call New TestService().Prepare(Op.UploadDocumentBody, 2002, "v1")),
                          Address:="10.0.0.9")
            End Sub)
    End Sub

    Private Shared Ended As New List(Of String)

    Private Shared Sub OnEnd(Context As HttpContext, SessionID As String)
        Ended.Add(SessionID)
    End Sub

    <Fact>
    Public Sub TheSessionTimerEndsTheIdleSessionsOnly()
        Site.Run(
            Sub()
                InRequest("WAUID=idle-session", Sub() SessionHelper.AssignSessionId())
                InRequest("WAUID=busy-session", Sub()
                                                    SessionHelper.AssignSessionId()
                                                    SessionHelper.Session("Busy") = True
                                                End Sub)
                AddHandler SessionHelper.OnSessionEnd, AddressOf OnEnd
                Try
                    GetType(SessionHelper).GetMethod("EndAllSessionsByTimer", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {Nothing, Nothing})
                Finally
                    RemoveHandler SessionHelper.OnSessionEnd, AddressOf OnEnd
                End Try
                Assert.Contains("idle-session", Ended)
                Assert.DoesNotContain("busy-session", Ended)
            End Sub)
    End Sub

End Class
