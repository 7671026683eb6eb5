Imports System.IO
Imports System.Security.Claims
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Management
Imports Xunit

Public Class SignInTests

    <Fact>
    Public Sub SignInBuildsTheContextAndSignOutTakesItDown()
        Site.Run(Sub()
            ' Users counts signed-in users; the login adds one and the logout removes it.
            Dim Users = WebServer.UserCountCounter, Count = Users.Value
            Dim Context = WebSession.Login("both", "both", API.AuthenticationMethod.Custom)
            Assert.Same(Context, WebSession.Context)
            Assert.Equal(150, Context.CurrentUser.ID)
            Assert.Equal(Count + 1, Users.Value)
            ' In this seed, ExecuteEvents is True for Departments and False for Users.
            Assert.True(Context.References.ExecuteEvents("Departments"))
            Assert.False(Context.References.ExecuteEvents("Users"))
            Assert.Equal(API.CurrentPeriodApplication.Document, Context.CurrentPeriod.Application)
            ' The temporary directory is named after the WAUID cookie's value, signin-both, under
            ' ~/users.
            Assert.Equal("~/users/signin-both/", Context.TempDirectory)
            Dim Upload = Path.Combine(HttpContext.Current.Server.MapPath(Context.TempDirectory), "upload.txt")
            File.WriteAllText(Upload, "x")
            WebSession.Profile.AddLastObject(Context.EDocuments.GetDocumentByID(2003))
            SessionHelper.Session("Basket") = "apples"

            ' Logout is expected to drop the context and the session values, delete the temporary
            ' files, expire the WAUID cookie, save the user's scope file and store the last opened
            ' objects.
            WebSession.Logout()
            Assert.Null(WebSession.Context)
            Assert.Null(SessionHelper.Session("Basket"))
            Assert.Equal(Count, Users.Value)
            Assert.False(File.Exists(Upload))
            Assert.True(HttpContext.Current.Response.Cookies("WAUID").Expires < Date.Now)
            Assert.True(File.Exists(HttpContext.Current.Server.MapPath("~/users/UsersScopes/User150Scope.dat")))
            ' Context was kept in a variable, so its UserProfile can still be read after the
            ' logout.
            Assert.Contains("""ID"":2003", Context.UserProfile.Settings("Explorer_LastOpened_1", True))
        End Sub, Cookies:="WAUID=signin-both")
    End Sub

    <Fact>
    Public Sub SignInRefusals()
        Site.Run(Sub()
            Dim Users = WebServer.UserCountCounter, Count = Users.Value
            ' A wrong password and a closed user both give Nothing; a reserved login throws even
            ' with spaces around it, and a user without any extension throws with its own message.
            Assert.Null(WebSession.Login("jdoe", "wrong", API.AuthenticationMethod.Custom))
            Assert.Null(WebSession.Login("left", "left", API.AuthenticationMethod.Custom))
            Dim Reserved = Assert.Throws(Of ArgumentException)(Function() WebSession.Login(" isBuilderSystem ", "x"))
            Assert.StartsWith("This login is reserved for the system", Reserved.Message)
            Dim NoExtension = Assert.Throws(Of Exception)(Function() WebSession.Login("guest", "guest", API.AuthenticationMethod.Custom))
            Assert.Equal("No extension is available to you. Ask your administrator for access.", NoExtension.Message)
            Assert.Null(WebSession.Context)
            Assert.Equal(Count, Users.Value)
            ' With IsMobile set and the query wss=1, the login is expected to need the SHAREPOINT
            ' licence and fail for lack of it.
            Utils.IsMobile = True
            Dim Wss = Assert.Throws(Of API.Exceptions.NoLicenseAvailable)(Function() WebSession.Login("jdoe", "secret", API.AuthenticationMethod.Custom))
            Assert.Equal("SHAREPOINT", Wss.LicenseCode)
        End Sub, Query:="wss=1", Cookies:="WAUID=signin-refused")
    End Sub

    <Fact>
    Public Sub ClaimsSignIn()
        Site.Run(Sub()
            Const Password = "http://schemas.microsoft.com/ws/2008/06/identity/authenticationmethod/password"
            Dim Secret As New Claim("http://schemas.vendor.example/ws/2015/identity/claims/secret", "secret")
            Dim Users = WebServer.UserCountCounter, Count = Users.Value
            ' The claims carry the password authentication method, the user name and the secret;
            ' without the name claim, below, the set is rejected as invalid.
            Dim Context = WebSession.Login(New ClaimsIdentity({New Claim(ClaimTypes.AuthenticationMethod, Password), New Claim(ClaimTypes.Name, "jdoe"), Secret}))
            Assert.Equal(102, Context.CurrentUser.ID)
            Assert.Equal(Count + 1, Users.Value)
            WebSession.Logout()
            Assert.Equal(Count, Users.Value)
            Assert.Throws(Of InvalidIdentityClaimsSetException)(
                Function() WebSession.Login(New ClaimsIdentity({New Claim(ClaimTypes.AuthenticationMethod, Password), Secret})))
            ' A Windows-authentication identity carrying only a UPN gives LoginException, and no
            ' context is left behind.
            Assert.Throws(Of LoginException)(Function() WebSession.Login(New ClaimsIdentity({New Claim(ClaimTypes.Upn, "jdoe@example.invalid"),
                New Claim(ClaimTypes.AuthenticationMethod, "http://schemas.microsoft.com/ws/2008/06/identity/authenticationmethod/windows")})))
            Assert.Null(WebSession.Context)
        End Sub, Cookies:="WAUID=signin-claims")
    End Sub

    <Fact>
    Public Sub TheSignedInUserAsJsonAndTheClosedUserCheck()
        Site.Run(Sub()
            Dim Context = TestUser.SignIn("admin", "admin")
            ' GetCurrentUserJSON serialises the ID, login, names and organisation, with a null
            ' DefaultCertificate for this user.
            Assert.Equal("{""ID"":101,""Login"":""admin"",""Name"":""Admin"",""FullName"":""Administrator"",""Organization"":""Demo Organisation"",""DefaultCertificate"":null}",
                         Utils.GetCurrentUserJSON())
            Assert.Equal("", Utils.CheckClosedAndDisabledUser(Context.CurrentUser))
            ' An active user gives the empty string; a closed one gives a message with the name
            ' and login, ending in vbCrLf.
            Assert.Equal("The task cannot be sent to Former Employee (left): the user is closed or disabled." & vbCrLf,
                         Utils.CheckClosedAndDisabledUser(Context.Users.GetUserByName("left")))
        End Sub, Cookies:=TestUser.SessionCookie("admin"))
    End Sub

End Class
