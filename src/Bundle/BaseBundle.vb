' Builds HTML tags for bundles of CSS or JavaScript sources and caches each tag in a process-wide
' dictionary. A caller creates a bundle through CreateInstanse, adds virtual paths or inline text
' with the chained methods, then calls Render or AsNamed with a virtual result path. In debug mode
' each source gets its own tag. In release mode the sources are joined, passed through
' PrepareFileContent and minified with the Ajax Minifier, and the JavaScript minifier also writes
' a source map. The result is written to the result path and returned as one tag whose query
' string carries an MD5 of the written text. The two subclasses supply the per-type preparation,
' minifier call and tag markup.
Imports System.Collections.Concurrent
Imports System.Threading
Imports Microsoft.Ajax
Imports Microsoft.Ajax.Utilities

Namespace Bundle

Public MustInherit Class BaseBundle

    ''' <summary>
    ''' Shared by every bundle of both types. Keys are result virtual paths stored by Render and
    ''' names stored by AsNamed, all in one key space, and no entry is ever removed.
    ''' </summary>
    Protected Shared FRendered As New ConcurrentDictionary(Of String, String)

    Protected FType As BundleType
    Protected FFileNames As List(Of String)
    Protected FIsDebug As Boolean = False
    Protected FIsWithoutMinification As Boolean = False

    ''' <summary>
    ''' Guards both the cache check in Render and the minifier call. SyncLock is reentrant, so
    ''' RenderRelease taking it again while Render holds it on the same thread does not block.
    ''' </summary>
    Protected Shared FMificationSyncObject As New Object

    ''' <summary>
    ''' Returns Nothing for any BundleType other than JavaScript or CSS.
    ''' </summary>
    Public Shared Function CreateInstanse(ByVal Type As BundleType) As BaseBundle
        Select Case Type
            Case BundleType.JavaScript
                Return New JavaScriptBundle
            Case BundleType.CSS
                Return New CSSBundle
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' The debug flag starts from the debug attribute of the compilation element in the web
    ''' configuration. ForceDebug and ForceRelease override it afterwards, but only if they are
    ''' called before the first Render of that result path.
    ''' </summary>
    Protected Sub New()
        FFileNames = New List(Of String)
        Dim compilation = DirectCast(System.Configuration.ConfigurationManager.GetSection("system.web/compilation"), System.Web.Configuration.CompilationSection)
        FIsDebug = compilation.Debug
    End Sub

    Public Function WithoutMinifier() As BaseBundle
        FIsWithoutMinification = True
        Return Me
    End Function

    Public Function Add(ByVal FileName As String) As BaseBundle
        FFileNames.Add(FileName)
        Return Me
    End Function

    ''' <summary>
    ''' Inline text is kept in the same list as paths and marked by a leading "!". RenderDebug,
    ''' RenderRelease and RenderTag test for it to tell the two apart.
    ''' </summary>
    Public Function AddString(ByVal Script As String) As BaseBundle
        FFileNames.Add("!" & Script)
        Return Me
    End Function

    Public Function ForceDebug() As BaseBundle
        FIsDebug = True
        Return Me
    End Function

    Public Function ForceRelease() As BaseBundle
        FIsDebug = False
        Return Me
    End Function

    ''' <summary>
    ''' Render caches the tag under FileName and this line stores it again under Name, so
    ''' GetNamed(Name) can later return it without the bundle object.
    ''' </summary>
    Public Function AsNamed(ByVal Name As String, ByVal FileName As String) As BaseBundle
        FRendered(Name) = Render(FileName)
        Return Me
    End Function

    ''' <summary>
    ''' Throws KeyNotFoundException instead of returning an empty string when neither AsNamed nor
    ''' Render has stored the key.
    ''' </summary>
    Public Shared Function GetNamed(ByVal Name As String) As String
        Dim result As String = ""
        If Not FRendered.TryGetValue(Name, result) Then
            Throw New KeyNotFoundException(String.Format("{0} not found.", Name))
        Else
            Return result
        End If
    End Function

    Public Overridable Function Render(ByVal FileName As String) As String
        Dim renderedContent As String = ""
        ' Only the first Render for a given FileName builds output. Later calls, from any
        ' instance, get the cached tag even if their file list or settings differ, for the life of
        ' the process. The lock keeps two requests from building and writing the same file at once.
        SyncLock FMificationSyncObject
            If (Not FRendered.TryGetValue(FileName, renderedContent)) Then
                renderedContent = If(FIsDebug, RenderDebug(FileName), RenderRelease(FileName))
                FRendered(FileName) = renderedContent
            End If
        End SyncLock
        Return renderedContent
    End Function

    Protected MustOverride Function PrepareFileContent(ByVal FileName As String, ByVal FileContent As String) As String

    Protected Overridable Function RenderDebug(ByVal VirtualResultFileName As String) As String
        Dim StringBuilder As New System.Text.StringBuilder()

        For Each FileName As String In FFileNames
            Try
                ' Debug emits one tag per source file, each hashed on its own bytes, so the files
                ' are served separately and unminified. Inline content has no file: its tag holds it.
                StringBuilder.AppendLine(RenderTag(FileName, If(FileName.StartsWith("!"), Nothing, Management.Utils.MD5(TryReadAllBytes(MapPath(FileName))))))
            Catch ioEx As System.IO.IOException
                ' A source that still cannot be read after the retries in TryReadAllBytes is
                ' logged and left out, and the tags for the other sources are still emitted.
                Log.LogException(ioEx)
                Continue For
            End Try
        Next

        Return StringBuilder.ToString()
    End Function

    ''' <summary>
    ''' The map sits next to the result, e.g. result "~/js/all.js" gives map "~/js/all.js.map". Both
    ''' are resolved to physical paths before any source is read.
    ''' </summary>
    Protected Overridable Function RenderRelease(ByVal VirtualResultFileName As String) As String
        Dim hash As String
        Dim Minified As String = ""
        Dim VirtualMapFileName As String = VirtualResultFileName & ".map"
        Dim PhysicalMapFileName As String = MapPath(VirtualMapFileName)
        Dim PhysicalResultFileName = MapPath(VirtualResultFileName)

        'Concat all files
        Dim Content As New System.Text.StringBuilder()
        Dim VirtualFileName As String
        For Each VirtualFileName In FFileNames
            Try

                ' Inline text is appended as it is, without PrepareFileContent, so a JavaScript
                ' fragment gets no source marker and no closing semicolon.
                If VirtualFileName.StartsWith("!") Then
                    Content.AppendLine(VirtualFileName.Substring(1))
                Else
                    Try
                        Dim FileContent As String = TryReadAllText(MapPath(VirtualFileName))
                        Content.AppendLine(PrepareFileContent(VirtualFileName, FileContent))
                    Catch ioEx As System.IO.IOException
                        ' An unreadable source is logged and skipped, so the bundle is built from
                        ' the remaining sources instead of failing.
                        Log.LogException(ioEx)
                        Continue For
                    End Try
                End If
            Catch ioEx As System.IO.IOException
                Log.LogWarning("!Concat {0}: file ""{1}"" not found.", FType.ToString(), MapPath(VirtualFileName))
                Log.LogException(ioEx)
                Continue For
            End Try
        Next

        'Minify
        Try
            ' Without minification the plain concatenation is written and MinifyContent is never
            ' called, so no map file is produced.
            If FIsWithoutMinification Then
                Minified = Content.ToString()
            Else
                'Applying minification synchronously, AjaxMin thread-safe only in VB.Net/C# parsers (+compile-time cache fix)
                SyncLock FMificationSyncObject
                    Minified = MinifyContent(Content.ToString(), PhysicalResultFileName, PhysicalMapFileName)
                End SyncLock
            End If
        Catch ex As Exception
            Log.LogWarning("!Minify {0}: error. See next message.", FType.ToString())
            Log.LogException(ex)
            ' The bundle is written unminified, so the page still gets the code.
            Minified = Content.ToString()
        End Try


        'File.WriteAllText with compatibility of code analysers
        System.IO.File.WriteAllText(PhysicalResultFileName, Minified, Text.Encoding.UTF8)

        ' The hash is taken over the same UTF-8 text that was just written. The h= value in the
        ' tag, and so the URL, changes whenever the file content changes.
        hash = Management.Utils.MD5(Text.Encoding.UTF8.GetBytes(Minified))
        Return RenderTag(VirtualResultFileName, hash)
    End Function

    ''' <summary>
    ''' Output collects in an in-memory StringBuilder while the source map streams straight to
    ''' SourceMapFileName. The map file is overwritten, in UTF-8 without a byte order mark, and its
    ''' package names the physical result file and map file.
    ''' </summary>
    Protected Overridable Function MinifyContent(ByVal contentConcatedString As String, ByVal ResultFileName As String,
                                                 ByVal SourceMapFileName As String)
        Dim resultContent As New System.Text.StringBuilder()

        Using stringWriter As New System.IO.StringWriter(resultContent)
            Using mapWriter As New System.IO.StreamWriter(SourceMapFileName, False, New System.Text.UTF8Encoding(False))
                Using sourceMap As New Microsoft.Ajax.Utilities.V3SourceMap(mapWriter)
                    'Microsoft.Ajax.Utilities.Minifier SourceMap
                    sourceMap.StartPackage(ResultFileName, SourceMapFileName)
                    Dim js As String = Nothing

                    Dim codeSettings = New Microsoft.Ajax.Utilities.CodeSettings() With {
                            .EvalTreatment = Microsoft.Ajax.Utilities.EvalTreatment.MakeImmediateSafe,
                            .PreserveImportantComments = False,
                            .SymbolsMap = sourceMap,
                            .TermSemicolons = True,
                            .MinifyCode = True,
                            .LocalRenaming = Microsoft.Ajax.Utilities.LocalRenaming.CrunchAll
                    }

                    Dim minifier As New Microsoft.Ajax.Utilities.Minifier()
                    js = GetMinifiedContent(minifier, contentConcatedString, codeSettings)

                    ' Any entry in the error list, not only a thrown exception, makes this method
                    ' return the unminified concatenation with the errors in a leading comment, so
                    ' the page still gets the code.
                    If minifier.ErrorList.Count > 0 Then
                        Return GenerateMinifierErrorsContent(contentConcatedString, minifier)
                    Else
                        stringWriter.Write(js)
                    End If
                    sourceMap.EndPackage()
                    ' EndFile writes the map reference into the same writer after the minified
                    ' code, so the reference ends up in the result file.
                    sourceMap.EndFile(stringWriter, vbCrLf)
                End Using
            End Using
        End Using

        Return resultContent.ToString()
    End Function

    Protected Function GenerateMinifierErrorsContent(ByVal contentConcatedString As String, minifier As Minifier) As String
        Dim resultContent As New System.Text.StringBuilder()
        resultContent.AppendLine("/* ")
        resultContent.AppendLine("An error occurred during minification, see errors below - returning concatenated content unminified.")

        For Each err As Object In minifier.ErrorList
            resultContent.AppendLine(err.ToString())
        Next

        resultContent.AppendLine(" */" & vbCrLf)

        resultContent.AppendLine(contentConcatedString)

        Return resultContent.ToString()
    End Function


    ''' <summary>
    ''' Resolves through HttpContext.Current, so rendering must run while an HTTP request is being
    ''' handled.
    ''' </summary>
    Protected Function MapPath(ByVal Path As String) As String
        Return System.Web.HttpContext.Current.Server.MapPath(Path)
    End Function

    ''' <summary>
    ''' Makes up to five reads with a 300 ms pause after each failed one, so a file held by another
    ''' writer gets about 1.5 seconds before an IOException is thrown. Each failure is logged as a
    ''' warning, and exceptions other than IOException propagate at once.
    ''' </summary>
    Protected Function TryReadAllBytes(ByVal FileName As String) As Byte()
        Dim Attempts = 1

        Do
            Try
                Return System.IO.File.ReadAllBytes(FileName)
            Catch ioEx As System.IO.IOException
                Log.LogWarning("!Trying read file ""{0}"" error: ""{1}"".", FileName, ioEx.Message)
            End Try
            Thread.Sleep(300)
            Attempts += 1
        Loop While Attempts <= 5

        Throw New System.IO.IOException(String.Format("Could not read file ""{0}"".", FileName))
    End Function
    ''' <summary>
    ''' Decodes the bytes as UTF-8 whatever encoding the file was saved in.
    ''' </summary>
    Protected Function TryReadAllText(ByVal FileName As String) As String
        Return System.Text.Encoding.UTF8.GetString(TryReadAllBytes(FileName))
    End Function

    Protected MustOverride Function RenderTag(ByVal FileName As String, ByVal Hash As String) As String
    Protected MustOverride Function GetMinifiedContent(ByVal Minifier As Microsoft.Ajax.Utilities.Minifier, ByVal FileContent As String, ByVal Settings As Microsoft.Ajax.Utilities.CodeSettings) As String

End Class

''' <summary>
''' CSS sources are joined unchanged and minified without a source map.
''' </summary>
Public Class CSSBundle
    Inherits BaseBundle

    Public Sub New()
        FType = BundleType.CSS
    End Sub

    Protected Overrides Function PrepareFileContent(ByVal FileName As String, ByVal FileContent As String) As String
        Return FileContent
    End Function

    ''' <summary>
    ''' Handles errors the same way as the base version, but opens no map writer, so release CSS
    ''' leaves no .map file beside the result.
    ''' </summary>
    Protected Overrides Function MinifyContent(contentConcatedString As String, ResultFileName As String, SourceMapFileName As String)
        Dim resultContent As New System.Text.StringBuilder
        Using stringWriter As New System.IO.StringWriter(resultContent)
            Dim codeSettings = New Microsoft.Ajax.Utilities.CodeSettings() With {
                .EvalTreatment = Microsoft.Ajax.Utilities.EvalTreatment.MakeImmediateSafe,
                .PreserveImportantComments = False,
                .TermSemicolons = True,
                .MinifyCode = True,
                .LocalRenaming = Microsoft.Ajax.Utilities.LocalRenaming.CrunchAll
                }

            Dim css As String
            Dim minifier = New Minifier()
            css = Me.GetMinifiedContent(minifier, contentConcatedString, codeSettings)

            If minifier.ErrorList.Count > 0 Then
                Return GenerateMinifierErrorsContent(contentConcatedString, minifier)
            End If

            stringWriter.Write(css)
        End Using
        Return resultContent.ToString()
    End Function

    Protected Overloads Overrides Function GetMinifiedContent(Minifier As Microsoft.Ajax.Utilities.Minifier, FileContent As String, Settings As Microsoft.Ajax.Utilities.CodeSettings) As String
        ' Clears the map on the shared settings so the style sheet minifier writes no symbol
        ' mapping.
        Settings.SymbolsMap = Nothing
        ' Ignoring CSS1062 keeps that message out of ErrorList, so a bundle with several @import
        ' rules is still minified instead of falling back to the error comment.
        Return Minifier.MinifyStyleSheet(FileContent, New CssSettings() With {
                .TermSemicolons = True,
                .IgnoreErrorList = "CSS1062" '"More than one @import rule might break parallelism."
                }, Settings)
    End Function

    Protected Overrides Function RenderTag(ByVal FileName As String, ByVal Hash As String) As String
        ' Inline content ("!" prefix) is written into a style element.
        If FileName.StartsWith("!") Then Return "<style type=""text/css"">" & FileName.Substring(1) & "</style>"
        ' Drops the first character of the path, e.g. "~/css/site.css" becomes "/css/site.css",
        ' and then appends the hash as h=.
        Dim File As String = FileName.Substring(1)
        Return String.Format("<link rel=""stylesheet"" type=""text/css"" href=""{0}?h={1}"" />", File, Hash)
    End Function

End Class

''' <summary>
''' Uses the base MinifyContent, so release JavaScript also gets a source map.
''' </summary>
Public Class JavaScriptBundle
    Inherits BaseBundle

    Public Sub New()
        FType = BundleType.JavaScript
    End Sub

    Protected Overrides Function PrepareFileContent(ByVal FileName As String, ByVal FileContent As String) As String
        ' Directives are stripped because, after concatenation, a leading "use strict" would apply
        ' to every later file. The semicolon closes a last statement left open, so the next file
        ' starts a new statement. The source marker goes before the file's text, so the source
        ' map credits that text to this file.
        Return "///#SOURCE 1 1 " & MapPath(FileName) & vbCrLf & _
            FileContent.Replace("""use strict"";", "").Replace("'use strict';", "") & vbCrLf & ";"
    End Function

    ''' <summary>
    ''' The settings built in the base MinifyContent carry the source map, so minified symbols map
    ''' back to the sources marked by PrepareFileContent.
    ''' </summary>
    Protected Overloads Overrides Function GetMinifiedContent(Minifier As Microsoft.Ajax.Utilities.Minifier, FileContent As String, Settings As Microsoft.Ajax.Utilities.CodeSettings) As String
        Return Minifier.MinifyJavaScript(FileContent, Settings)
    End Function

    Protected Overrides Function RenderTag(ByVal FileName As String, ByVal Hash As String) As String
        ' Inline content goes into a script element, and any other path loses its first character,
        ' as in the CSS version.
        If FileName.StartsWith("!") Then Return "<script>" & FileName.Substring(1) & "</script>"
        Dim File As String = FileName.Substring(1)
        Return String.Format("<script src=""{0}?h={1}""></script>", File, Hash)
    End Function

End Class

End Namespace
