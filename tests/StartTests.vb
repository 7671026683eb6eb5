Imports System.IO
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Authentication
Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub StartEndsAtTheLicenceRefusalAndLogsIt()
        Site.Run(
            Sub()
                Assert.Throws(Of API.Exceptions.NoLicenseAvailable)(Sub() WebServer.Start(HttpContext.Current.Server))
                Assert.False(WebServer.IsInitialized)
                Dim Log = File.ReadAllText(Directory.GetFiles(HttpContext.Current.Server.MapPath("~/Logs"), "*.WebAccess.log").Single())
                Assert.Contains(vbTab & "Server" & vbTab & "Information" & vbTab & "WebAccess starting...", Log)
                Assert.DoesNotContain("WebAccess start complete.", Log)
            End Sub)
    End Sub

    <Fact>
    Public Sub AuthenticationProvidersAreFoundByNameAndTheAlternateDiffersFromThePrimary()
        Site.Run(
            Sub()
                Assert.IsType(Of CustomAuthenticationProvider)(WebServer.AuthenticationProvider("Custom"))
                Assert.Equal("Custom", WebServer.AuthenticationProvider("Custom").Settings.Name)
                Assert.Same(WebServer.AuthenticationProvider("Custom"), WebServer.AlternateAuthenticationProvider("Windows"))
                Assert.Throws(Of AuthenticationProviderNotFoundException)(Function() WebServer.AuthenticationProvider("Windows"))
                Assert.Throws(Of AuthenticationProviderNotFoundException)(Function() WebServer.AlternateAuthenticationProvider("custom"))
            End Sub)
    End Sub

    <Fact>
    Public Sub StepsBehindTheCheckLoadViewsCountersCachesAndThePool()
        Site.Run(
            Sub()
                Assert.Equal("/App_Sprites/Doc/zip_16.png", Settings.View.ImgByExtension("ZIP", 16))
                Assert.True(Settings.ColumnSettings.EDocumentColumns.ContainsKey("empty"))
                Assert.Contains(WebServer.UserCountCounter, API.Application.DiagnosticCounters("Server"))
                Assert.Equal(6, API.Application.DiagnosticCounters("Cache").Count())
                Assert.NotNull(ModelFactory.WorkTreeCache)
                Assert.NotNull(ModelFactory.DocumentVersionsCache)
                Assert.True(API.Reports.SBApplicationPool.IsOpen)
                Assert.True(WebServer.RequestTracer.IsEnabled)
            End Sub)
    End Sub

End Class
