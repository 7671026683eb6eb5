Imports System.IO
Imports TelreLor.WebAccess.Settings
Imports Xunit

Public Class SettingsFilesTests

    Private Shared ReadOnly SiteFolder As String =
        Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src"))

    <Fact>
    Public Sub ImageByExtLoadsAndFallsBackToTheEmptyExtension()
        View.init(Path.Combine(SiteFolder, "App_Data", "ImageByExt.xml"))
        Assert.Equal("/App_Sprites/Doc/pdf_32.png", View.ImgByExtension("PDF"))
        Assert.Equal("/App_Sprites/Doc/word_16.png", View.ImgByExtension("docx", 16))
        Assert.Equal("/App_Sprites/Doc/unknown_32.png", View.ImgByExtension("xyz"))
    End Sub

End Class
