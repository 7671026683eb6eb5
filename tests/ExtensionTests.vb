Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Management
Imports TelreLor.WebAccess.Settings
Imports Xunit
Imports Ext = TelreLor.WebAccess.Extension

''' <summary>
''' Covers which extensions each request can see, how the available-object settings merge,
''' reloading, localization and the current extension. Every test runs its checks inside Site.Run,
''' and each test that writes extension files or sets the server language passes OwnSite:=True.
''' </summary>
Public Class ExtensionTests

    <Fact>
    Public Sub EachUserSeesTheExtensionsHisGroupsAdmitAndTheDenyWins()
        Site.Run(Sub()
            Assert.Equal("DefaultSettings", Settings.Extension.DefaultSettings.Name)
            ' Two extensions, Clerks and Standard, are loaded besides the defaults. Keys are
            ' sorted before comparing, so the assertion does not depend on the dictionary's order.
            Assert.Equal({"Clerks", "Standard"}, Settings.Extension.Extensions.Keys.OrderBy(Function(K) K))
            ' A request that carries only a WAUID cookie and never signs in still sees both
            ' extensions.
            InRequest("WAUID=ext-nobody", Sub() Assert.Equal({"Clerks", "Standard"}, Ext.Extensions.Keys.OrderBy(Function(K) K)))
            ' jdoe is admitted to the same two extensions as the anonymous request.
            AsUser("jdoe", "secret", Sub()
                Assert.Equal({"Clerks", "Standard"}, Ext.Extensions.Keys.OrderBy(Function(K) K))
            End Sub)
            InRequest("WAUID=ext-both", Sub()
                ' After signing in as both, Clerks is gone completely. The key list holds only
                ' Standard, and indexing Clerks gives Nothing instead of throwing.
                TestUser.SignIn("both", "both")
                Assert.Equal({"Standard"}, Ext.Extensions.Keys)
                Assert.Null(Ext.Extensions("Clerks"))
            End Sub)
        End Sub)
    End Sub

    <Fact>
    Public Sub AvailabilityMergesTheDefaultsWithTheUsersOwnExtensions()
        Site.Run(Sub()
            AsUser("jdoe", "secret", Sub()
                ' jdoe's merged AccessMode on Currencies is Full, yet write availability is still
                ' refused. IsReferenceAvailableForWrite therefore weighs more than the merged
                ' mode.
                Assert.Equal(ItemAccessMode.Full, Ext.AvailableObjectsSettings.References("Currencies").AccessMode)
                Assert.False(Ext.IsReferenceAvailableForWrite("Currencies"))
                Assert.True(Ext.IsReferenceAvailableForWrite("Departments"))
            End Sub)
            AsUser("admin", "admin", Sub()
                ' For admin the same reference merges to ReadOnly.
                Assert.Equal(ItemAccessMode.ReadOnly, Ext.AvailableObjectsSettings.References("Currencies").AccessMode)
                Assert.False(Ext.IsReferenceAvailableForWrite("Currencies"))
                ' A Nothing reference name counts as unavailable and raises no error.
                Assert.False(Ext.IsReferenceAvailableForRead(Nothing))
                Assert.True(Ext.IsReferenceAvailableForRead("Currencies") AndAlso Ext.IsReferenceAvailableForRead("Salaries"))
                Assert.True(Ext.IsReferenceVisibile("Departments"))
                ' The MEMO document kind is hidden in admin's merged settings.
                Assert.False(Ext.AvailableObjectsSettings.EDocKinds("MEMO").IsVisible)
            End Sub)
            ' With no Context the settings alone decide.
            InRequest("WAUID=ext-nobody", Sub() Assert.True(Ext.IsReferenceAvailableForWrite("Departments")))
        End Sub)
    End Sub

    <Fact>
    Public Sub OneUsersMergeLeavesTheExtensionsOwnSettingsAlone()
        Site.Run(Sub()
            ' Auditing, for admins and visitors, hides Currencies and opens Users, which Standard has read-only.
            IO.File.WriteAllText(IO.Path.Combine(Settings.Extension.ExtensionDir, "Auditing.xml"),
                "<Extension name=""Auditing""><Authorization><Allow groups=""Admins;Visitors"" /></Authorization><AvailableObjects><References>" &
                "<Reference name=""Currencies"" access=""NONE"" /><Reference name=""Users"" access=""FULL"" /></References></AvailableObjects></Extension>")
            ' The new Auditing.xml counts only after ReloadExtensions reads the extension folder
            ' again.
            Settings.Extension.ReloadExtensions()
            ' Auditing sets NONE on Currencies for Admins, but admin's merged mode on Currencies
            ' stays ReadOnly.
            AsUser("admin", "admin", Sub() Assert.Equal(ItemAccessMode.ReadOnly, Ext.AvailableObjectsSettings.References("Currencies").AccessMode))
            ' Own reads one extension's own settings, not a user's merged view.
            Dim Own = Function(Name As String, Ref As String) Settings.Extension.Extensions(Name).AvailableObjectsSettings.References(Ref).AccessMode
            ' After admin's merge, Auditing still holds None on Currencies and Standard still
            ' holds ReadOnly on Users. The merge built its own result and changed neither
            ' extension.
            Assert.Equal({ItemAccessMode.None, ItemAccessMode.ReadOnly}, {Own("Auditing", "Currencies"), Own("Standard", "Users")})
            ' guest cannot read Currencies once Auditing is loaded.
            AsUser("guest", "guest", Sub() Assert.False(Ext.IsReferenceAvailableForRead("Currencies")))
        End Sub, OwnSite:=True)
    End Sub

    <Fact>
    Public Sub ReloadingEveryExtensionServesTheChangedCard()
        Site.Run(Sub()
            ' Audit builds an extension file with one EDocument card of type AUDIT whose Main tab
            ' shows the given text.
            Dim Audit = Function(Text As String) "<Extension name=""Auditing""><Cards><Card type=""EDocument"" edoctype=""AUDIT""><Tabs>" &
                "<Tab id=""Main"" text=""" & Text & """ /></Tabs></Card></Cards></Extension>"
            Dim FileName = IO.Path.Combine(Settings.Extension.ExtensionDir, "Auditing.xml")
            ' The file is written and reloaded twice, so the card served must be the second text,
            ' not the first.
            IO.File.WriteAllText(FileName, Audit("Audit card v3"))
            Settings.Extension.ReloadExtensions()
            IO.File.WriteAllText(FileName, Audit("Audit card v4"))
            Settings.Extension.ReloadExtensions()
            ' Reloading one extension keeps the folder covers of the others (Standard's 1006).
            Ext.ReloadExtension("Auditing")
            Assert.True(Settings.Extension.CommonFolderCoverSettings.Contains("1006"))
            ' jdoe's card lookup returns the v4 text after the reload of both the folder and the
            ' single extension.
            AsUser("jdoe", "secret", Sub() Assert.Equal("Audit card v4", Ext.CardSettings("EDocument", "AUDIT").Tabs("Main").Text))
        End Sub, OwnSite:=True)
    End Sub

    <Fact>
    Public Sub ARussianServerSpeaksRussian()
        Site.Run(Sub()
            ' The server store is reached through the non-public static Store property by
            ' reflection, and its System.Language is set to ru.
            Dim Store = GetType(API.Application).GetProperty("Store", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
            DirectCast(Store, SBRSE.Server.ServerStore).System.Language = "ru"
            Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
            ' The thread culture is saved before switching to ru-RU and restored in Finally, so
            ' later code on this thread keeps its culture even when an assertion fails.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ru-RU")
            Try
                ' Reloading after the language change is what brings in the Russian strings
                ' checked below.
                Settings.Extension.ReloadExtensions()
                Assert.Equal("Не удалось войти в систему. Проверьте имя пользователя и пароль.", WebSession.L("ERR_LOGIN_FAILED"))
                Assert.Equal("Стандартное", Settings.Extension.Extensions("Standard").GetLocalizationString("STANDARD_TITLE"))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = Culture
            End Try
        End Sub, OwnSite:=True)
    End Sub

    <Fact>
    Public Sub CurrentExtensionCardsAndLocalization()
        Site.Run(Sub()
            AsUser("jdoe", "secret", Sub()
                ' Current is assigned directly for jdoe and keeps the Standard extension.
                Ext.Current = Settings.Extension.Extensions("Standard")
                Assert.Equal("Standard", Ext.Current.Name)
                Assert.Equal("Standard", Localization.GetResourceString("STANDARD_TITLE"))
                ' The STD card comes from Clerks although Current is Standard. From then on
                ' LocalizationSource names Clerks.
                Assert.Equal("Clerks", Ext.CardSettings("EDocument", "STD").ExtensionName)
                Assert.Equal("Clerks", Ext.LocalizationSource.Name)
                Assert.Equal("Full", Localization.GetResourceString("RIGHT_FULL"))
                ' An unknown code returns text that starts with the code and " (" instead of
                ' throwing.
                Assert.StartsWith("NO_SUCH_CODE (", Localization.GetResourceString("NO_SUCH_CODE"))
            End Sub)
            AsUser("admin", "admin", Sub()
                Ext.Current = Settings.Extension.Extensions("Clerks")
                ' For admin, assigning Clerks leaves Current as the very DefaultSettings object.
                Assert.Same(Settings.Extension.DefaultSettings, Ext.Current)
                Ext.Current = Settings.Extension.Extensions("Standard")
            End Sub)
        End Sub)
    End Sub

End Class
