Imports System.IO
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Bundle
Imports TelreLor.WebAccess.Management
Imports Xunit

''' <summary>
''' Each test reads HttpContext.Current inside Site.Run and writes under its own folder (bt-rel,
''' bt-dbg, bt-css, bt-err), so the bundles and maps of one test never overwrite those of another.
''' </summary>
Public Class BundleTests

    ''' <summary>Writes the files of a test under ~/Name/ and returns the folder.</summary>
    Private Shared Function Sources(Name As String, ParamArray Files As String()) As String
        ' Files holds name and content pairs, so Sources("x", "a.js", "var a;") writes "var a;" to
        ' ~/x/a.js; an odd count fails at Files(i + 1) with an index out of range.
        Dim Dir = HttpContext.Current.Server.MapPath("~/" & Name)
        Directory.CreateDirectory(Dir)
        For i = 0 To Files.Length - 1 Step 2
            File.WriteAllText(Path.Combine(Dir, Files(i)), Files(i + 1))
        Next
        Return Dir
    End Function

    <Fact>
    Public Sub ReleaseScriptIsJoinedMinifiedHashedAndMappedToEachSource()
        Site.Run(
            Sub()
                Dim Dir = Sources("bt-rel",
                    "a.js", "function first(alpha) {" & vbCrLf & "  return alpha + 1;" & vbCrLf & "}" & vbCrLf,
                    "b.js", """use strict"";" & vbCrLf & "function second(beta) {" & vbCrLf & "  return first(beta) * 2;" & vbCrLf & "}")
                ' ForceRelease takes the joined and minified path whatever the build, and Render
                ' writes ~/bt-rel/all.js and returns the single script tag.
                Dim Tag = BaseBundle.CreateInstanse(BundleType.JavaScript).Add("~/bt-rel/a.js").Add("~/bt-rel/b.js").
                    AddString("var third = second(1);").ForceRelease.Render("~/bt-rel/all.js")
                Dim Result = File.ReadAllText(Path.Combine(Dir, "all.js"))
                ' The expected text shows the release rules: local parameters are renamed (alpha
                ' and beta both become n), whitespace and b.js's "use strict" directive are
                ' dropped, the inline string is appended last, and a sourceMappingURL line naming
                ' all.js.map closes the file.
                Assert.Equal("function first(n){return n+1}function second(n){return first(n)*2}var third=second(1);" & vbCrLf &
                             "//# sourceMappingURL=all.js.map" & vbCrLf, Result)
                ' The h query value is the MD5 of the UTF-8 bytes of the written bundle, so any
                ' change to the output changes the URL.
                Assert.Equal("<script src=""/bt-rel/all.js?h=" & Utils.MD5(Text.Encoding.UTF8.GetBytes(Result)) & """></script>", Tag)
                ' Each file's code is credited to that file, and to no other source.
                Dim Map = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(Dir, "all.js.map")))
                Assert.Equal("all.js", CStr(Map("file")))
                ' Only the two files are listed as sources; the inline string adds no entry to the
                ' map.
                Assert.Equal({"a.js", "b.js"}, Map("sources").ToObject(Of String()))
                ' The tag is made once per result file: a later bundle of that name gets it unchanged.
                Assert.Equal(Tag, BaseBundle.CreateInstanse(BundleType.JavaScript).Add("~/bt-rel/b.js").ForceRelease.Render("~/bt-rel/all.js"))
                ' The second render names b.js alone, yet all.js keeps its first content, so the
                ' tag and its hash match the first one.
                Assert.Equal(Result, File.ReadAllText(Path.Combine(Dir, "all.js")))
            End Sub)
    End Sub

    <Fact>
    Public Sub DebugGivesOneTagPerFileHashedOnItsBytesAndSkipsAMissingOne()
        Site.Run(
            Sub()
                Dim Dir = Sources("bt-dbg", "a.js", "var a = 1;", "b.js", "var b = 2;")
                ' none.js does not exist on disk, and ForceDebug takes the per-file path.
                Dim Tags = BaseBundle.CreateInstanse(BundleType.JavaScript).Add("~/bt-dbg/a.js").Add("~/bt-dbg/none.js").Add("~/bt-dbg/b.js").
                    AddString("var c = 3;").ForceDebug.Render("~/bt-dbg/all.js")
                ' In debug the hash is taken over each file's raw bytes, the missing file yields
                ' no tag and no error, the inline string is written inside its own script element,
                ' and every tag ends with Environment.NewLine.
                Assert.Equal("<script src=""/bt-dbg/a.js?h=" & Utils.MD5(File.ReadAllBytes(Path.Combine(Dir, "a.js"))) & """></script>" & Environment.NewLine &
                             "<script src=""/bt-dbg/b.js?h=" & Utils.MD5(File.ReadAllBytes(Path.Combine(Dir, "b.js"))) & """></script>" & Environment.NewLine &
                             "<script>var c = 3;</script>" & Environment.NewLine, Tags)
                ' Debug output writes no joined bundle file.
                Assert.False(File.Exists(Path.Combine(Dir, "all.js")))
            End Sub)
    End Sub

    <Fact>
    Public Sub StylesAreMinifiedOrJoinedVerbatimAndLinked()
        Site.Run(
            Sub()
                Dim Dir = Sources("bt-css", "a.css", "@import url(x.css);" & vbCrLf & "@import url(y.css);" & vbCrLf & "body { color : #ff0000; }")
                Dim Tag = BaseBundle.CreateInstanse(BundleType.CSS).Add("~/bt-css/a.css").AddString(".b { margin: 0px 0px }").ForceRelease.Render("~/bt-css/all.css")
                ' The expected result shortens #ff0000 to #f00 and 0px to 0, drops spaces and line
                ' breaks, and keeps both @import rules in their order.
                Dim Result = File.ReadAllText(Path.Combine(Dir, "all.css"))
                ' Repeated @import (CSS1062) is not reported; style sheets get no source map.
                Assert.Equal("@import url(x.css);@import url(y.css);body{color:#f00;}.b{margin:0 0;}", Result)
                Assert.Equal("<link rel=""stylesheet"" type=""text/css"" href=""/bt-css/all.css?h=" & Utils.MD5(Text.Encoding.UTF8.GetBytes(Result)) & """ />", Tag)
                ' Style sheets get no source map file.
                Assert.False(File.Exists(Path.Combine(Dir, "all.css.map")))
                BaseBundle.CreateInstanse(BundleType.CSS).Add("~/bt-css/a.css").AddString(".b { margin: 0px 0px }").WithoutMinifier.ForceRelease.Render("~/bt-css/plain.css")
                ' WithoutMinifier joins the sources verbatim, the file's text and then the inline
                ' string, each followed by Environment.NewLine.
                Assert.Equal(File.ReadAllText(Path.Combine(Dir, "a.css")) & Environment.NewLine & ".b { margin: 0px 0px }" & Environment.NewLine, File.ReadAllText(Path.Combine(Dir, "plain.css")))
            End Sub)
    End Sub

    <Fact>
    Public Sub ScriptWithASyntaxErrorIsReportedAgainstItsFileAndServedUnminified()
        Site.Run(
            Sub()
                ' bad.js has an unclosed parameter list, so it cannot be parsed.
                Dim Dir = Sources("bt-err", "good.js", "var good = 1;", "bad.js", "function broken( {")
                BaseBundle.CreateInstanse(BundleType.JavaScript).Add("~/bt-err/good.js").Add("~/bt-err/bad.js").ForceRelease.Render("~/bt-err/all.js")
                Dim Result = File.ReadAllText(Path.Combine(Dir, "all.js"))
                Assert.StartsWith("/* " & Environment.NewLine & "An error occurred during minification", Result)
                ' The error text names bad.js by its full path followed by "(", and good.js never
                ' appears that way.
                Assert.Contains(Path.Combine(Dir, "bad.js") & "(", Result)
                Assert.DoesNotContain(Path.Combine(Dir, "good.js") & "(", Result)
                ' The unminified fallback follows each source with a line break and a lone ";", so
                ' the scripts stay separate statements when joined.
                Assert.Contains("var good = 1;" & vbCrLf & ";", Result)
                Assert.EndsWith("function broken( {" & vbCrLf & ";" & Environment.NewLine & Environment.NewLine, Result)
                ' A minifier that throws (here its map can't be written) leaves the bundle unminified, not empty.
                Directory.CreateDirectory(Path.Combine(Dir, "one.js.map"))
                BaseBundle.CreateInstanse(BundleType.JavaScript).Add("~/bt-err/good.js").ForceRelease.Render("~/bt-err/one.js")
                Assert.Contains("var good = 1;", File.ReadAllText(Path.Combine(Dir, "one.js")))
            End Sub)
    End Sub

    <Fact>
    Public Sub ContextMenusAndListActionsAreRenderedIntoTheirScripts()
        Site.Run(
            Sub()
                ' The menu and action scripts are written under ~/js/m, so the folder must exist
                ' first.
                Directory.CreateDirectory(HttpContext.Current.Server.MapPath("~/js/m"))
                Dim Clerks = Settings.Extension.Extensions("Clerks")
                Assert.Equal("~/js/m/clerks_menu.js", Clerks.ContextMenusSettings("Clerks"))
                ' The "Clerks" and "Other" keys both resolve to the same clerks_menu.js, one menu
                ' script for the extension.
                Assert.Equal("~/js/m/clerks_menu.js", Clerks.ContextMenusSettings("Other"))
                Assert.Equal("~/js/m/clerks_action.js", Clerks.ListActionsSettings("Clerks"))
                Dim Menu = File.ReadAllText(HttpContext.Current.Server.MapPath("~/js/m/clerks_menu.js"))
                ' The menu script declares contextMenuSettings keyed by object type (EDocument),
                ' and flags such as separator are written as the string "true", not a boolean.
                Assert.StartsWith("var contextMenuSettings={EDocument:{items:[{name:""Open"",text:""Open"",icon:""open_16.png"",jsaction:""OpenObject(this)""}," &
                                  "{name:""Download"",text:""Download"",icon:""download_16.png"",jsaction:""DownloadDocument(this)"",separator:""true""}", Menu)
                Dim Actions = File.ReadAllText(HttpContext.Current.Server.MapPath("~/js/m/clerks_action.js"))
                ' The list actions script keys its settings by list name (EDocuments), and an item
                ' may carry a hyperlink and innewwindow in place of a jsaction.
                Assert.StartsWith("var listActionsSettings={EDocuments:{items:[{text:""Open"",icon:""open_16.png"",jsaction:""OpenObject(this)""}," &
                                  "{text:""Send by e-mail"",icon:""mail_16.png"",hyperlink:""mailto:"",innewwindow:""true""}],settings:{name:""EDocuments""}}};", Actions)
            End Sub)
    End Sub

End Class
