Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Management
Imports TelreLor.WebAccess.Settings
Imports Xunit

Public Class ExtensionTests

    <Fact>
    Public Sub EachUserSeesTheExtensionsHisGroupsAdmitAndTheDenyWins()
        Site.Run(
            Sub()
                Assert.Equal("DefaultSettings", Settings.Extension.DefaultSettings.Name)
                Assert.Equal({"Clerks", "Standard"}, Settings.Extension.Extensions.Keys.OrderBy(Function(K) K))
                InRequest("WAUID=ext-nobody", Sub() Assert.Equal({"Clerks", "Standard"}, WebAccess.Extension.Extensions.Keys.OrderBy(Function(K) K)))
                InRequest(TestUser.SessionCookie("jdoe"),
                          Sub()
                              TestUser.SignIn("jdoe", "secret")
                              Assert.Equal({"Clerks", "Standard"}, WebAccess.Extension.Extensions.Keys.OrderBy(Function(K) K))
                          End Sub)
                InRequest("WAUID=ext-both",
                          Sub()
                              TestUser.SignIn("both", "both")
                              Assert.Equal({"Standard"}, WebAccess.Extension.Extensions.Keys)
                              Assert.Null(WebAccess.Extension.Extensions("Clerks"))
                          End Sub)
            End Sub)
    End Sub

    <Fact>
    Public Sub AvailabilityMergesTheDefaultsWithTheUsersOwnExtensions()
        Site.Run(
            Sub()
                InRequest(TestUser.SessionCookie("jdoe"),
                          Sub()
                              TestUser.SignIn("jdoe", "secret")
                              Assert.Equal(ItemAccessMode.Full, WebAccess.Extension.AvailableObjectsSettings.References("Currencies").AccessMode)
                              Assert.False(WebAccess.Extension.IsReferenceAvailableForWrite("Currencies"))
                              Assert.True(WebAccess.Extension.IsReferenceAvailableForWrite("Departments"))
                          End Sub)
                InRequest(TestUser.SessionCookie("admin"),
                          Sub()
                              TestUser.SignIn("admin", "admin")
                              Assert.Equal(ItemAccessMode.ReadOnly, WebAccess.Extension.AvailableObjectsSettings.References("Currencies").AccessMode)
                              Assert.False(WebAccess.Extension.IsReferenceAvailableForWrite("Currencies"))
                              Assert.False(WebAccess.Extension.IsReferenceAvailableForRead(Nothing))
                              Assert.True(WebAccess.Extension.IsReferenceAvailableForRead("Currencies"))
                              Assert.True(WebAccess.Extension.IsReferenceAvailableForRead("Salaries"))
                              Assert.True(WebAccess.Extension.IsReferenceVisibile("Departments"))
                              Assert.False(WebAccess.Extension.AvailableObjectsSettings.EDocKinds("MEMO").IsVisible)
                          End Sub)
            End Sub)
    End Sub

    <Fact>
    Public Sub CurrentExtensionCardsAndLocalization()
        Site.Run(
            Sub()
                InRequest(TestUser.SessionCookie("jdoe"),
                          Sub()
                              TestUser.SignIn("jdoe", "secret")
                              WebAccess.Extension.Current = Settings.Extension.Extensions("Standard")
                              Assert.Equal("Standard", WebAccess.Extension.Current.Name)
                              Assert.Equal("Standard", Localization.GetResourceString("STANDARD_TITLE"))
                              Assert.Equal("Clerks", WebAccess.Extension.CardSettings("EDocument", "STD").ExtensionName)
                              Assert.Equal("Clerks", WebAccess.Extension.LocalizationSource.Name)
                              Assert.Equal("Sign-in failed. Check your login and password.", Localization.GetResourceString("ERR_LOGIN_FAILED"))
                              Assert.StartsWith("NO_SUCH_CODE (", Localization.GetResourceString("NO_SUCH_CODE"))
                              Assert.Equal("Standard", WebAccess.Extension.CardSettings("Task").ExtensionName)
                          End Sub)
                InRequest(TestUser.SessionCookie("admin"),
                          Sub()
                              TestUser.SignIn("admin", "admin")
                              WebAccess.Extension.Current = Settings.Extension.Extensions("Clerks")
                              Assert.Same(Settings.Extension.DefaultSettings, WebAccess.Extension.Current)
                              WebAccess.Extension.Current = Settings.Extension.Extensions("Standard")
                          End Sub)
            End Sub)
    End Sub

End Class
