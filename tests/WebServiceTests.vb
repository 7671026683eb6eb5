Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Web
Imports TelreLor.WebAccess
Imports Xunit

Public Class WebServiceTests

    <Fact>
    Public Sub ServiceBaseGivesTheSessionsContextOrRefuses()
        ' With no signed-in context, Ctx(False) returns Nothing while Ctx(), Docs() and Profile()
        ' throw ContextNotFoundException. Once signed in, they hand back the session's own
        ' objects.
        Site.Run(Sub()
            InRequest("WAUID=service-nobody", Sub()
                Dim Service As New TestService
                Assert.Null(Service.Ctx(False))
                Assert.Throws(Of API.Exceptions.ContextNotFoundException)(Function() Service.Ctx())
                Assert.Throws(Of API.Exceptions.ContextNotFoundException)(Function() Service.Docs())
                Assert.Throws(Of API.Exceptions.ContextNotFoundException)(Function() Service.Profile())
            End Sub)
            AsUser("admin", "admin", Sub()
                Dim Service As New TestService
                ' Assert.Same: the service returns the session's context instance, not a new one
                ' per call.
                Assert.Same(WebSession.Context, Service.Ctx())
                Assert.Same(WebSession.Profile, Service.Profile())
                Assert.Equal("Departments", Service.Ref("Departments").Name)
                Assert.Equal("Contract with Acme", Service.Docs().GetDocumentByID(2001).Name)
            End Sub)
        End Sub)
    End Sub

    ''' <summary>
    ''' Both thread cultures are saved and restored, because Language() changes them on the test
    ''' thread that later tests share.
    ''' </summary>
    Private Shared Sub AssertLanguage(Expected As String, Cookies As String, Optional Headers As String = "")
        Dim Culture = Thread.CurrentThread.CurrentCulture, UICulture = Thread.CurrentThread.CurrentUICulture
        Try
            InRequest(Cookies, Sub()
                Call New TestService().Language()
                ' Language() sets culture and UI culture to the same name.
                Assert.Equal({Expected, Expected}, {Thread.CurrentThread.CurrentCulture.Name, Thread.CurrentThread.CurrentUICulture.Name})
            End Sub, Headers:=Headers)
        Finally
            Thread.CurrentThread.CurrentCulture = Culture
            Thread.CurrentThread.CurrentUICulture = UICulture
        End Try
    End Sub

    <Fact>
    Public Sub SetupLanguageTakesTheSessionsOrTheBrowsersLanguage()
        Site.Run(Sub()
            ' Signing in with ru-RU stores the language in session service-ru, so a later request
            ' carrying that cookie picks it up.
            InRequest("WAUID=service-ru", Sub() WebSession.Login("both", "both", API.AuthenticationMethod.Custom, New CultureInfo("ru-RU")))
            ' The session's language wins over the browser's Accept-Language.
            AssertLanguage("ru-RU", "WAUID=service-ru", "Accept-Language: de-DE")
            ' With no session, de-DE is not yet among the configured languages, so en-US is used.
            AssertLanguage("en-US", "", "Accept-Language: de-DE")
            ' Store is a non-public shared property of API.Application; its System object carries
            ' the system language changed below.
            Dim System = DirectCast(GetType(API.Application).GetProperty("Store", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), SBRSE.Server.ServerStore).System
            Dim Languages = API.Application.Settings.Languages
            System.Language = "ru"
            Languages("de-DE") = "Deutsch"
            Languages("ru-RU") = "Russian"
            Try
                ' Worked: by q-value the order is fr-FR 0.9, de-DE 0.8, ru-RU 0.7; fr-FR is not
                ' configured, so de-DE, the next preferred, wins over ru-RU.
                AssertLanguage("de-DE", "", "Accept-Language: fr-FR;q=0.9, de-DE;q=0.8, ru-RU;q=0.7")
                ' No configured match gives en-US, even though the system language is now "ru".
                AssertLanguage("en-US", "", "Accept-Language: fr-FR")
            Finally
                ' Restored in a Finally because the languages and the system object outlive this
                ' test within the site.
                System.Language = "en"
                Languages.Remove("de-DE")
                Languages.Remove("ru-RU")
            End Try
        End Sub)
    End Sub

    <Fact>
    Public Sub TheResponseEnvelopes()
        Site.Run(Sub()
            ' Worked: the plain Fail keeps the error whole as "No|at 3" but cuts the warning at
            ' "^", leaving "Mind".
            Dim Failed = WebServiceResponse.Fail("No|at 3", "Mind^why")
            Assert.Equal({"False", "No|at 3", "Mind"}, {CStr(Failed.Success), Failed.Error, Failed.Warning})
            ' The generic Fail cuts the error at "|" to "No", turns an empty warning into Nothing
            ' and keeps the result 7.
            Dim FailedOf = WebServiceResponse(Of Integer).Fail("No|at 3", "", 7)
            Assert.Equal({"No", Nothing, "7"}, {FailedOf.Error, FailedOf.Warning, CStr(FailedOf.Result)})
            Dim ID = TestUser.SignIn("admin", "admin").ID.ToString()
            ' OK() takes the context ID from the signed-in session and returns 0 as its result.
            Dim Auth = DirectCast(AuthenticationServiceResponse.OK(), AuthenticationServiceResponse)
            Assert.Equal({"True", "0", ID}, {CStr(Auth.Success), CStr(Auth.Result), Auth.ContexID})
        End Sub, Cookies:=TestUser.SessionCookie("admin"))
    End Sub

    <Fact>
    Public Sub ALaunchFileForAReferenceRecordUrl()
        Site.Run(Sub()
            Dim Output As New StringWriter()
            ' compcode arrives URL-encoded and is expected decoded as "DEPART MENTS"; Extra is a
            ' parameter the launch file has no named key for.
            Dim Request As New HttpContext(New TestRequest("reference.asp", "id=801&compcode=DEPART%20MENTS&view=Main&ofid=7&Extra=1", Output, "", ""))
            Request.ApplicationInstance = New HttpApplication()
            Dim Attr As SiteCompTypeAttribute = Nothing
            ' Attr is filled through its ByRef argument alongside the returned type.
            Dim CompType = HyperLink.GetCompTypeByURL(Request, Attr)
            Assert.Equal(SiteCompType.ctReference, CompType)
            Assert.Equal("reference.asp", Attr.PageName)
            HyperLink.Build_ISBFile(CompType, Request)
            Assert.Equal("application/octet-stream", Request.Response.ContentType)
            ' Worked: id, compcode, view and ofid become ID, ComponentCode, ViewCode and
            ' OurFirmID, Extra passes through as "extra", and the reference page gives
            ' ComponentType=1. Each CRLF line end is turned into "|" for the comparison.
            Assert.Equal("Version=ISB7|SystemCode=DEMO|ComponentType=1|ComponentCode=DEPART MENTS|ID=801|ViewCode=Main|OurFirmID=7|extra=1|",
                         Output.ToString().Replace(vbCrLf, "|"))
        End Sub)
    End Sub

End Class
