Imports System.IO
Imports TelreLor.WebAccess.Settings
Imports Xunit

Public Class SettingsFilesTests

    ''' <summary>
    ''' Four levels up from the test output folder is the repository root, as in the site host, and
    ''' its src folder holds the site.
    ''' </summary>
    Private Shared ReadOnly SiteFolder As String =
        Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src"))

    <Fact>
    Public Sub ImageByExtLoadsAndFallsBackToTheEmptyExtension()
        ' View.init loads the extension table from App_Data; lookups ignore case, default to the
        ' 32-pixel size and fall back to the unknown image for extensions not listed.
        View.init(Path.Combine(SiteFolder, "App_Data", "ImageByExt.xml"))
        Assert.Equal("/App_Sprites/Doc/pdf_32.png", View.ImgByExtension("PDF"))
        Assert.Equal("/App_Sprites/Doc/word_16.png", View.ImgByExtension("docx", 16))
        Assert.Equal("/App_Sprites/Doc/unknown_32.png", View.ImgByExtension("xyz"))
    End Sub

    <Fact>
    Public Sub AnOrderedDictionaryOfSettingsFindsAPairAndCopiesItsPairs()
        Dim Cover As New FolderCoverSettings("/covers/a.html")
        Dim Dict As New OrderedDictionary(Of String, FolderCoverSettings) From {{"a", Cover}, {"b", New FolderCoverSettings("/covers/b.html")}}
        ' Contains matches the key "A" against "a", so the key comparison ignores case; ToList
        ' keeps the insertion order.
        Assert.True(Dict.Contains(New KeyValuePair(Of String, FolderCoverSettings)("A", Cover)))
        Assert.Equal({"a", "b"}, Dict.ToList().Select(Function(Pair) Pair.Key))
    End Sub

End Class
