Imports Ionic.Zip
Imports System.IO
Imports System.IO.Compression
Imports TelreLor.WebAccess.API
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Resources
Imports TelreLor.WebAccess.Models
Imports SBRSE.Constants
Imports TelreLor.WebAccess.Authentication
Imports TelreLor.WebAccess.MsOfficeIntegrationLibrary
Imports TelreLor.Foundation.Monads
Imports Newtonsoft.Json
Imports System.Web.Configuration
Imports System.Globalization
Imports TelreLor.WebAccess.Settings
Namespace Management
Public Class Utils

    ''' <summary>
    ''' Marker comment written into the rendered page after the control. RenderControlWithScripts
    ''' and CutUnnecessaryTags both search for its last occurrence. The text before it is the
    ''' control's markup. The text after it is where startup scripts are collected from.
    ''' </summary>
    Public Const EndRenderControlBlock As String = "<!-- End RENDERCONTROL BLOCK -->"
    ''' <summary>
    ''' Working copy of the string that ClearStringFromBadChars is cleaning, so BadCharsReplacement
    ''' can look at the characters on either side of each match. ThreadStatic gives every thread its
    ''' own value, so two requests cleaning strings on different threads do not overwrite each
    ''' other.
    ''' </summary>
    <ThreadStatic> Private Shared InputStr As String
    ''' <summary>
    ''' Backing field for the Resources property. It stays Nothing until the first call to L.
    ''' </summary>
    Private Shared FResourceManager As ResourceManager
    ''' <summary>
    ''' Maps a folder ID to the time its cover files were last generated. It is shared by every
    ''' request in the process. GenerateFolderCoverFiles reads it for the cache check and also uses
    ''' it as the lock object while regenerating. It lives only in memory, so after a restart every
    ''' cover is rebuilt on its first request.
    ''' </summary>
    Private Shared FolderCoverCreatedDate As New Concurrent.ConcurrentDictionary(Of Integer, DateTime)

    Public Shared ReadOnly Property ProductName() As Object
        Get
            ' The name is chosen by the application language. A language without a Case falls
            ' through and returns Nothing.
            Select Case Application.Language
                Case ApplicationLanguage.English
                    Return "Conterra"
                Case ApplicationLanguage.Russian
                    Return "JALTAVEX"
            End Select
            Return Nothing
        End Get
    End Property

    Public Shared ReadOnly Property ProductFullName() As Object
        Get
            ' Same language switch as ProductName. Any other language also yields Nothing here.
            Select Case Application.Language
                Case ApplicationLanguage.English
                    Return "Meldatia Conterra"
                Case ApplicationLanguage.Russian
                    Return "JALTAVEX"
            End Select
            Return Nothing
        End Get
    End Property

    Public Shared ReadOnly Property ProductVersion() As String
        Get
            ' Reads the file version resource of the running assembly's file on disk, not the
            ' assembly version attribute.
            Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileVersion
        End Get
    End Property

#Region "IsMobile"
    ''' <summary>
    ''' Every device flag in this region is kept in session state under its own key. CBool of a
    ''' missing entry gives False, so a flag that was never set reads as False.
    ''' </summary>
    Public Shared Property IsMobile() As Boolean
        Get
            Return CBool(SessionHelper.Session("IsMobile", Nothing))
        End Get
        Set(ByVal value As Boolean)
            SessionHelper.Session("IsMobile", Nothing) = value
        End Set
    End Property

    ''' <summary>
    ''' Kept under a separate session key from IsMobile. Like the other flags, it reads False until
    ''' something sets it.
    ''' </summary>
    Public Shared Property IsSetMobileProperty() As Boolean
        Get
            Return CBool(SessionHelper.Session("IsSetMobileProperty", Nothing))
        End Get
        Set(ByVal value As Boolean)
            SessionHelper.Session("IsSetMobileProperty", Nothing) = value
        End Set
    End Property

    ''' <summary>
    ''' Has no storage of its own. It is always the negation of the session IsMobile flag.
    ''' </summary>
    Public Shared ReadOnly Property IsMain() As Boolean
        Get
            Return Not IsMobile
        End Get
    End Property

    Public Shared Property IsSmartphone() As Boolean
        Get
            Return CBool(SessionHelper.Session("IsSmartphone", Nothing))
        End Get
        Set(ByVal value As Boolean)
            SessionHelper.Session("IsSmartphone", Nothing) = value
        End Set
    End Property

    Public Shared Property IsTablet() As Boolean
        Get
            Return CBool(SessionHelper.Session("IsTablet", Nothing))
        End Get
        Set(ByVal value As Boolean)
            SessionHelper.Session("IsTablet", Nothing) = value
        End Set
    End Property

    Public Shared Property IsTouch() As Boolean
        Get
            Return CBool(SessionHelper.Session("IsTouch", Nothing))
        End Get
        Set(ByVal value As Boolean)
            SessionHelper.Session("IsTouch", Nothing) = value
        End Set
    End Property

    Public Shared Property IsIEMobile() As Boolean
        Get
            Return CBool(SessionHelper.Session("IsIEMobile", Nothing))
        End Get
        Set(ByVal value As Boolean)
            SessionHelper.Session("IsIEMobile", Nothing) = value
        End Set
    End Property

    ''' <summary>
    ''' Возвращает папку с картинками для iPhone/смартфонов
    ''' </summary>
    Public Shared ReadOnly Property iPhoneImagesFolder() As String
        Get
            ' IIf returns Object, so the value is converted back to String. The result is either
            ' "/iphone" or empty, meant to be joined into an image path.
            Return IIf(IsSmartphone, "/iphone", "")
        End Get
    End Property

    ''' <summary>
    ''' Возвращает папку с images для pda.
    ''' </summary>
    Public Shared ReadOnly Property PDAImagesFolder()
        Get
            ' No return type is declared, so this is Object. It yields "/pda" for mobile sessions
            ' and an empty string otherwise.
            Return IIf(IsMobile, "/pda", "")
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Пользователь зашел в систему из WEB Storage System
    ''' </summary>
    Public Shared ReadOnly Property IsWSS()
        Get
            ' True only when the query parameter wss is exactly "1". A missing parameter or any
            ' other value gives False. The result is returned as Object because no type is
            ' declared.
            Return Not String.IsNullOrEmpty(HttpContext.Current.Request.QueryString("wss")) AndAlso HttpContext.Current.Request.QueryString("wss") = "1"
        End Get
    End Property

    ''' <summary>
    ''' Возвращает WSS Server Time (приходит в строке запроса auth)
    ''' </summary>
    Public Shared ReadOnly Property WSSServerTime() As DateTime
        Get
            ' The auth parameter is expected to be Base64 text produced by EncryptString, holding
            ' a DateTime.ToBinary value written as a decimal Int64.
            Dim SrvTimeStr As String = HttpContext.Current.Request.QueryString("auth")
            Dim SrvTime As DateTime = Nothing
            ' A missing parameter makes DecryptString return Nothing, which leaves SrvTime at its
            ' default value of DateTime.MinValue. Bad Base64, a failed decryption or a non-numeric
            ' result are logged and also give MinValue.
            Try
                SrvTimeStr = DecryptString(SrvTimeStr)
                If (Not String.IsNullOrEmpty(SrvTimeStr)) Then
                    SrvTime = DateTime.FromBinary(Long.Parse(SrvTimeStr))
                End If
            Catch ex As Exception
                Log.LogError("!Unable to decrypt/parse param 'auth' in URL")
            End Try
            Return SrvTime
        End Get
    End Property

    ''' <summary>
    ''' Проверяет, можно ли доверять значению WebStorageServerTime.
    ''' </summary>
    Public Shared ReadOnly Property IsTrustWSSServerTime() As Boolean
        Get
            'Если уже проверяли - возвращаем результат
            If (CBool(SessionHelper.Session("IsTrustWSSServerTime", Nothing))) Then Return True

            ' Accepts the server time only if it lies strictly within ten minutes of the local
            ' clock on either side. For example, at 12:00 anything between 11:50 and 12:10, both
            ' ends excluded, is trusted. A MinValue from a missing auth parameter always fails the
            ' lower bound. Only a positive answer is stored in the session; a negative one is
            ' recomputed on every call.
            Dim SrvTime As DateTime = WSSServerTime
            Dim n As DateTime = DateTime.Now
            If (n.AddMinutes(10) > SrvTime) Then
                If (DateTime.Now.AddMinutes(-10) < SrvTime) Then
                    SessionHelper.Session("IsTrustWSSServerTime", Nothing) = True
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

#Region "Конфигурирование модулей"
    ''' <summary>
    ''' Проверяет наличие лицензии на модуль.
    ''' </summary>
    ''' <param name="ModuleName">Наименование модуля</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Каждый вызов checkLicense является транзакцией, поэтому количество доступных лицензий кэшируется.
    ''' </remarks>
    Public Shared ReadOnly Property HasLicense(ByVal ModuleName As String) As Boolean
        Get
            ' The count is cached per module name in application session state, so only the first
            ' call for a module queries AvailableLicensesCount. A cached 0 is not Nothing, so a
            ' module without licenses is not queried again either.
            If Application.Session("Licenses", ModuleName) Is Nothing Then
                Application.Session("Licenses", ModuleName) = Application.AvailableLicensesCount(ModuleName, False)
            End If

            ' The comparison is late-bound on the cached Object value. Any count above zero means
            ' the module is licensed.
            Return Application.Session("Licenses", ModuleName) > 0
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Позвращаем строку запроса для передачи пользователя из WSS в WebAccess
    ''' </summary>
    Public Shared ReadOnly Property WSSUrlParam(Optional ByVal IsFirstParam As Boolean = False)
        Get
            ' Produces "?wss=1" when it must start the query string, "&wss=1" when appended to an
            ' existing one, and an empty string outside WSS sessions. This lets callers tack it
            ' onto any URL unconditionally.
            Return IIf(IsWSS, IIf(IsFirstParam, "?", "&") & "wss=1", "")
        End Get
    End Property

#Region "Управление пользовательским интерфейсом"

    ''' <summary>
    ''' Функция, определяющая, мобилен ли объект запроса.
    ''' </summary>
    Public Shared ReadOnly Property IsMobileForErrorPages() As Boolean
        Get
            ' Unlike IsMobile, this inspects the current request directly instead of session
            ' flags. A missing or empty User-Agent counts as not mobile. Otherwise either the
            ' browser capability or a lower-cased substring match on a few known agent tokens is
            ' enough.
            If Not String.IsNullOrEmpty(HttpContext.Current.Request.UserAgent) Then
                Dim Agent As String = HttpContext.Current.Request.UserAgent.ToLower
                Return HttpContext.Current.Request.Browser.IsMobileDevice _
                    OrElse Agent.Contains("ipod") _
                    OrElse Agent.Contains("iphone") _
                    OrElse Agent.Contains("android") _
                    OrElse Agent.Contains("iemobile") _
                    OrElse Agent.Contains("opera mobi")
            Else
                Return False
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Renders a control outside the normal page. A throwaway Page with one HtmlForm hosts the
    ''' control, and Server.Execute runs that page into a StringWriter. The method returns the
    ''' control's markup with the page and form wrapper cut away. Through Scripts it returns the
    ''' bodies of the script blocks emitted after the control, joined with ";", or Nothing when
    ''' there are none.
    ''' </summary>
    Public Shared Function RenderControlWithScripts(ByVal Control As Control, ByRef Scripts As String, Optional ByVal AfterAddMethod As AfterAddMethodDelegate = Nothing) As String
        Dim Writer As New StringWriter()
        Dim HostPage As New Page()
        Dim Form As New HtmlForm()
        HostPage.Controls.Add(Form)
        Form.Controls.Add(Control)
        If AfterAddMethod IsNot Nothing Then
            ' The callback runs once the control sits in the form but before the end marker is
            ' added. Anything it adds to the form is therefore rendered before the marker and
            ' becomes part of the returned markup.
            AfterAddMethod.Invoke()
        End If
        ' Added last so that in the output it follows everything the control and the callback
        ' rendered. Both the script search and the final cut depend on it.
        Form.Controls.Add(New LiteralControl(EndRenderControlBlock))
        ' False for preserveForm means the current request's QueryString and Form collections are
        ' not passed to the executed page.
        HttpContext.Current.Server.Execute(HostPage, Writer, False)
        Dim Html As String = Writer.ToString()
        ' Only the text from the last marker to the end of the page is searched. Script blocks
        ' inside the control's own markup therefore stay in the returned HTML and are not
        ' collected. What is collected is whatever the page writes after the form content, such as
        ' registered startup scripts.
        Dim LastBlock As String = Html.Substring(Html.LastIndexOf(EndRenderControlBlock))
        ' The lazy quantifiers with Singleline let a script body span lines but stop at the first
        ' closing tag. Group 1 is the body, so a script that only has a src attribute contributes
        ' an empty string.
        Dim Matches As MatchCollection = Regex.Matches(LastBlock, "<script.*?>(.*?)<\/script>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim ScriptList As New List(Of String)
        For Each M As Object In Matches
            ScriptList.Add(M.Groups(1).Value)
        Next
        ' For example, bodies "a()" and "b()" become "a();b()". A result that is empty or only
        ' whitespace, including one from src-only scripts, is reported as Nothing.
        Scripts = String.Join(";", ScriptList)
        If String.IsNullOrWhiteSpace(Scripts) Then
            Scripts = Nothing
        End If
        Return CutUnnecessaryTags(Html)
    End Function

    ''' <summary>
    ''' Same rendering as RenderControlWithScripts, with the collected scripts thrown away.
    ''' </summary>
    Public Shared Function RenderControl(ByVal Control As Control, Optional ByVal AfterAddMethod As AfterAddMethodDelegate = Nothing) As String
        Dim Scripts As String = Nothing
        Return RenderControlWithScripts(Control, Scripts, AfterAddMethod)
    End Function

    ''' <summary>
    ''' Keeps only the text between the end of the first "&lt;/div&gt;" (six characters long) and
    ''' the last end marker. This drops the page, form and hidden-field markup written ahead of the
    ''' control. For example, "&lt;form&gt;&lt;div&gt;hidden&lt;/div&gt;&lt;p&gt;x&lt;/p&gt;&lt;!--
    ''' End RENDERCONTROL BLOCK --&gt;" gives "&lt;p&gt;x&lt;/p&gt;".
    ''' </summary>
    Private Shared Function CutUnnecessaryTags(ByVal html As String) As String
        Dim StartIndex As Integer = html.IndexOf("</div>")
        Dim EndIndex As Integer = html.LastIndexOf(EndRenderControlBlock)
        Return html.Substring(StartIndex + 6, EndIndex - StartIndex - 6)
    End Function

    ''' <summary>
    ''' Repeatedly replaces the first run of '|' or of '^' until none is left, then HTML-encodes the
    ''' result. Each run becomes ". " unless a period already sits next to it, in which case the run
    ''' is simply removed. For example, "a||^b" becomes "a. ^b" and then "a. . b". "Done.|Next"
    ''' becomes "Done.Next".
    ''' </summary>
    Public Shared Function ClearStringFromBadChars(ByVal Input As String) As String
        Dim M As Match
        Dim Pattern As String = "(\|)+|(\^)+"
        Dim Rx As New Regex(Pattern)
        ' Must be assigned before the loop because BadCharsReplacement reads the neighbours from
        ' this field. It is reassigned after every replacement so the next check sees the current
        ' text.
        InputStr = Input
        Do
            ' Regex.Match and Rx.Replace with count 1 both start at the beginning of the string,
            ' so they find the same first run. The index in M therefore describes the run actually
            ' being replaced.
            M = Regex.Match(InputStr, Pattern)
            If Not String.IsNullOrEmpty(M.Value) Then
                InputStr = Rx.Replace(InputStr, BadCharsReplacement(M), 1)
            End If
        Loop While Not String.IsNullOrEmpty(M.Value)
        Return HttpUtility.HtmlEncode(InputStr)
    End Function

    ''' <summary>
    ''' PrevIndex is the character just before the run and NextIndex the one just after it. The
    ''' start or end of the string counts as a non-period. The separator ". " is returned only when
    ''' neither neighbour is a period, so a sentence never gains a doubled full stop.
    ''' </summary>
    Private Shared Function BadCharsReplacement(ByVal m As Match) As String
        Dim Result As String = Nothing
        Dim PrevIndex As Integer = m.Index - 1
        Dim NextIndex As Integer = PrevIndex + m.Value.Length + 1
        If (PrevIndex < 0 OrElse InputStr(PrevIndex) <> ".") AndAlso (NextIndex > InputStr.Length - 1 OrElse InputStr(NextIndex) <> ".") Then
            Result = ". "
        Else
            Result = ""
        End If
        Return Result
    End Function

    Public Shared Function DecodeStr(ByVal Str As String) As String
        ' Always decodes as UTF-8, whatever the request encoding.
        Return HttpUtility.UrlDecode(Str, Encoding.UTF8)
    End Function

    ''' <summary>
    ''' First decodes as UTF-8. If that yields characters that IsIncorrectChar rejects, such as
    ''' U+FFFD left by byte sequences that are not valid UTF-8, the raw URL is decoded again with
    ''' code page 1251. That result is then URL-decoded once more with the default UTF-8 decoding.
    ''' </summary>
    Public Shared Function DecodeRawUrl(ByVal RawUrl As String) As String
        Dim Result As String = HttpUtility.UrlDecode(RawUrl, Encoding.UTF8)
        If IsIncorrectChar(Result) Then
            Result = HttpUtility.UrlDecode(HttpUtility.UrlDecode(RawUrl, Encoding.GetEncoding(1251)))
        End If
        Return Result
    End Function

    Public Shared Function IsIncorrectChar(ByVal str As String) As Boolean
        If Not String.IsNullOrEmpty(str) Then
            For i As Integer = 0 To str.Length - 1
                If Char.GetUnicodeCategory(str(i)) > UnicodeCategory.CurrencySymbol Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    Public Shared Function StrToBase64(ByVal Str As String) As String
        ' Uses the server's configured code page, not UTF-8, so Base64ToStr must use the same page
        ' for the text to round-trip. Characters the code page cannot represent are replaced
        ' during encoding and cannot be recovered.
        Return Convert.ToBase64String(Encoding.GetEncoding(WebServer.EncodingCodePage).GetBytes(Str))
    End Function

    Public Shared Function Base64ToStr(ByVal Base64Str As String) As String
        Return Encoding.GetEncoding(WebServer.EncodingCodePage).GetString(Convert.FromBase64String(Base64Str))
    End Function

    ''' <summary>
    ''' Turns an error string into display HTML. The text is cut at the first '|' that is not
    ''' between a pair of &amp;quot; entities. CR-LF pairs and the two-character sequence
    ''' backslash-n become &lt;br/&gt;, and tabs become spaces. The non-detailed form then keeps
    ''' only the text before the first '^'. The detailed form turns each '^' into a line break.
    ''' </summary>
    Public Shared Function MaskingErrorStringFromISBuilder(ByVal ErrorStr As String, Optional ByVal Detailed As Boolean = False) As String
        Dim Builder As StringBuilder = Nothing
        Dim InQuotes As Boolean = False
        Dim LastIndex As Integer = ErrorStr.Length - 1
        For i As Integer = 0 To LastIndex - 1
            If ErrorStr(i) = "|"c AndAlso Not InQuotes Then
                Builder = New StringBuilder(ErrorStr.Substring(0, i))
                Exit For
            End If
            ' An &quot; entity toggles the quoted state. Adding 5 to i, plus the loop's own step,
            ' moves past the whole six-character entity. For example, in 'Bad
            ' &quot;a|b&quot;|trace' the first '|' is quoted, so the cut happens at the second
            ' one, giving 'Bad &quot;a|b&quot;'.
            If ErrorStr(i) = "&"c AndAlso i + 5 <= LastIndex AndAlso ErrorStr(i + 1) = "q"c AndAlso ErrorStr(i + 2) = "u"c AndAlso ErrorStr(i + 3) = "o"c AndAlso ErrorStr(i + 4) = "t"c AndAlso ErrorStr(i + 5) = ";"c Then
                InQuotes = Not InQuotes
                i += 5
            End If
        Next
        If Builder Is Nothing Then
            Builder = New StringBuilder(ErrorStr)
        End If
        ' In VB "\n" is the literal two characters backslash and n, not a newline, so this catches
        ' escaped newlines that arrive as text.
        Builder.Replace(vbCrLf, "<br/>").Replace("\n", "<br/>").Replace(vbTab, " ")
        Dim Str As String = Builder.ToString()
        If Not Detailed Then
            Dim Index As Integer = Str.IndexOf("^")
            If Index = -1 Then
                Return Str
            End If
            ' For example, "Failed^details" becomes "Failed" when Detailed is False.
            Return Str.Substring(0, Index)
        End If
        Dim Trimmed As String = Str.Trim()
        ' When the only '^' is the last character of the trimmed text, it is just dropped. For
        ' example, "Failed^ " becomes "Failed". Otherwise every '^' in the untrimmed builder
        ' becomes <br/>, so "A^B" gives "A<br/>B".
        If Trimmed.IndexOf("^") = Trimmed.Length - 1 Then
            Return Trimmed.Replace("^", "")
        End If
        Return Builder.Replace("^", "<br/>").ToString()
    End Function

    Public Shared Function ChangeParamInURL(ByVal URL As String, ByVal param As String, ByVal value As String) As String
        Dim M As Match
        ' The parameter name is lower-cased and inserted into the pattern without escaping, and
        ' matching ignores case. The separator class also matches a literal '|'. The value runs up
        ' to the next '(', ')', '?', '|' or '&'.
        Dim Rx As New Regex("([\?|&]{1})" & param.ToLower() & "=([^(\?|&)]*)", RegexOptions.IgnoreCase)
        Dim Result As String = URL
        If Rx.IsMatch(Result) Then
            M = Rx.Match(Result)
            ' Keeps the separator of the first match and writes the new value unencoded. For
            ' example, ("page.aspx?id=5&x=1", "id", "7") gives "page.aspx?id=7&x=1". Rx.Replace
            ' rewrites every occurrence, each with that first separator.
            Result = Rx.Replace(Result, M.Groups(1).Value & param & "=" & value)
        Else
            ' When the parameter is absent it is appended, with "&" if a query string already
            ' exists and "?" otherwise. For example, ("page.aspx", "id", "7") gives
            ' "page.aspx?id=7".
            If Result.Contains("?") Then
                Result = Result & "&" & param & "=" & value
            Else
                Result = Result & "?" & param & "=" & value
            End If
        End If
        Return Result
    End Function

    Public Shared Function RemoveParamFromURL(ByVal URL As String, ByVal param As String) As String
        Dim Rx As Regex
        ' Removes name=value together with one following separator and puts back the leading
        ' separator. Trailing '?' and '&' left at the end are then trimmed. For example, removing
        ' x from "a?x=1&y=2" gives "a?y=2", and removing x from "a?y=2&x=1" gives "a?y=2&" and
        ' then "a?y=2".
        Dim Pattern As String = "([?|&]{1})" & param.ToLower() & "=([^(?|&)]*)([?|&]?)"
        Dim Result As String = URL
        Rx = New Regex(Pattern, RegexOptions.IgnoreCase)
        If Rx.IsMatch(Result) Then
            Result = Regex.Replace(Result, Pattern, "$1", RegexOptions.IgnoreCase)
            While Result.EndsWith("&") OrElse Result.EndsWith("?")
                Result = Result.Remove(Result.Length - 1, 1)
            End While
        End If
        Return Result
    End Function

    Public Shared Function GetParamInURL(ByVal URL As String, ByVal param As String, Optional ByVal DefaultValue As String = "") As String
        Dim M As Match
        ' Only the first occurrence is read, up to the next '&'. The value is returned without
        ' URL-decoding. A missing parameter returns DefaultValue, while a present but empty one
        ' returns "".
        Dim Rx As New Regex("([?&]{1})" & param.ToLower() & "=([^&]*)", RegexOptions.IgnoreCase)
        If Not Rx.IsMatch(URL) Then
            Return DefaultValue
        End If
        M = Rx.Match(URL)
        Return M.Value.Substring(M.Value.IndexOf("="c) + 1)
    End Function

    Private Shared Function ParseUrl(ByVal url As String) As Dictionary(Of String, String)
        ' The Uri constructor needs an absolute URL and throws on a relative one.
        Return ParseUrl(New Uri(url))
    End Function

    Private Shared Function ParseUrl(ByVal uri As Uri) As Dictionary(Of String, String)
        Dim Result As New Dictionary(Of String, String)
        ' The query is split on both '&' and ';' with empty pieces dropped, and each piece is
        ' split on '='. Keys are lower-cased, so a later duplicate overwrites an earlier one.
        ' Extra '=' signs inside a value are joined back. For example, "?a=1&B=x=y&c" gives a →
        ' "1", b → "x=y" and c → "".
        For Each Parts As String() In uri.Query.TrimStart("?"c).Split({"&", ";"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Split({"="}, StringSplitOptions.RemoveEmptyEntries))
            Result(Parts(0).ToLower()) = If(Parts.Length > 2, String.Join("=", Parts, 1, Parts.Length - 1), If(Parts.Length > 1, Parts(1), ""))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Returns Nothing when the document is Nothing or has no database lock. Otherwise it returns a
    ''' localized notice saying whether the current user or someone else holds the lock. The
    ''' document name passes through ClearStringFromBadChars, which also HTML-encodes it, and the
    ''' other user's login is HTML-encoded.
    ''' </summary>
    Public Shared Function CheckExportedWithLock(ByVal EDoc As EDocument) As String
        If EDoc IsNot Nothing AndAlso EDoc.DatabaseLock.IsLocked Then
            If EDoc.DatabaseLock.IsLockedByMe Then
                Return String.Format(Localization.GetResourceString("EDOCUMENT_IS_LOCK_BY_YOU"), ClearStringFromBadChars(EDoc.Name), EDoc.DatabaseLock.LockTime.ToString())
            End If
            Return String.Format(Localization.GetResourceString("EDOCUMENT_IS_LOCK_BY_USER"), ClearStringFromBadChars(EDoc.Name), HttpContext.Current.Server.HtmlEncode(EDoc.DatabaseLock.LockedByUser), EDoc.DatabaseLock.LockTime.ToString())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the blocking conditions in a fixed priority order, and the first one that holds
    ''' decides the single message. The order is read-only rights, signed version, archive storage,
    ''' version lock, then database lock. An empty string means nothing blocks the action.
    ''' TextForExport only selects export or edit wording. For example, a signed version that is
    ''' also locked reports only the signature.
    ''' </summary>
    Public Shared Function EDocumentCheckExported(ByVal EDoc As EDocument, ByVal Version As EDocumentVersionModel, Optional ByVal TextForExport As Boolean = True) As String
        Dim UserName As String
        Dim Message As String = ""
        UserName = ""
        If EDoc.IsReadOnlyRights Then
            Message = String.Format(Localization.GetResourceString(If(TextForExport, "WRN_UNABLE_EXPORT_WITH_LOCK", "WRN_CANT_EDIT_WITH_LOCK")), Version.Number, ClearStringFromBadChars(EDoc.Name))
        ElseIf Version.IsSigned Then
            Message = String.Format(Localization.GetResourceString(If(TextForExport, "WRN_CANT_EXPORT_IN_SIGNED_VERSION", "WRN_CANT_EDIT_IN_SIGNED_VERSION")), Version.Number, ClearStringFromBadChars(EDoc.Name))
        ElseIf EDoc.IsInArchiveStorage Then
            Message = Localization.GetResourceString("EDOCUMENT_IN_ARCHIVE_STORAGE")
        ElseIf Version.Lock.IsLocked Then
            If Version.Lock.IsLockedByMe Then
                Message = String.Format(Localization.GetResourceString(If(TextForExport, "WRN_CANT_EXPORT_DOC_VER_LOCKED_BY_ME", "WRN_CANT_EDIT_DOC_VER_LOCKED_BY_ME")), Version.Number, ClearStringFromBadChars(EDoc.Name), Version.Lock.LockTime)
            Else
                ' The lock holder is shown by full name when the login resolves to a known user,
                ' otherwise by the raw login stored on the lock.
                Dim LockUser As User = WebSession.Context.Users.GetUserByName(Version.Lock.LockedByUser)
                If LockUser Is Nothing Then
                    UserName = Version.Lock.LockedByUser
                Else
                    UserName = LockUser.FullName
                End If
                Message = String.Format(Localization.GetResourceString(If(TextForExport, "WRN_CANT_EXPORT_DOC_VER_LOCKED", "WRN_CANT_EDIT_DOC_VER_LOCKED")), Version.Number, ClearStringFromBadChars(EDoc.Name), UserName, Version.Lock.LockTime)
            End If
        ElseIf Version.DatabaseLock.IsLocked Then
            If Not Version.DatabaseLock.IsLockedByMe Then
                Dim LockUser As User = WebSession.Context.Users.GetUserByName(Version.DatabaseLock.LockedByUser)
                If LockUser Is Nothing Then
                    UserName = Version.DatabaseLock.LockedByUser
                Else
                    UserName = LockUser.FullName
                End If
                Message = String.Format(CultureInfo.CurrentCulture, Localization.GetResourceString(If(TextForExport, "WRN_CANT_EXPORT_DOC_VER_LOCKED_DB", "WRN_CANT_EDIT_DOC_VER_LOCKED_DB")), Version.Number, ClearStringFromBadChars(EDoc.Name), UserName, Version.DatabaseLock.LockTime)
            Else
                Message = String.Format(CultureInfo.CurrentCulture, Localization.GetResourceString(If(TextForExport, "WRN_CANT_EXPORT_DOC_VER_LOCKED_DB_BY_ME", "WRN_CANT_EDIT_DOC_VER_LOCKED_DB_BY_ME")), Version.Number, ClearStringFromBadChars(EDoc.Name), Version.DatabaseLock.LockTime)
            End If
        End If
        Return Message
    End Function

    Public Shared Function CheckAndGetLastActualVersionModel(ByVal Doc As EDocument) As EDocumentVersionModel
        ' The Full model is needed because LastActualVersion is read from it. Having no actual
        ' version is an error carrying the document name, not a Nothing result.
        Dim Model As EDocumentModel = CType(WebSession.ModelFactory.GetObjectModel(Doc, ModelType.Full, Nothing), EDocumentModel)
        If Model.LastActualVersion Is Nothing Then
            Throw New Exception(WebSession.Context.L("ERR_NO_VERSIONS_AVAILIBLE", API.Context.ResourceSources.WebAccess, Model.Name))
        End If
        Return Model.LastActualVersion
    End Function

    Public Shared Function CheckLocked(ByVal EDoc As EDocument, Optional ByVal IsEditMode As Boolean = False, Optional ByVal Mode As CardMode = CardMode.cmLite) As String
        ' A message is produced only in edit mode, outside the lite card mode, and only when the
        ' global lock is held by something other than this holder. When IsLockedByThis is True the
        ' lock is treated as ours and Nothing is returned.
        If IsEditMode AndAlso Mode <> CardMode.cmLite AndAlso EDoc.GlobalLock.IsLocked AndAlso Not EDoc.GlobalLock.IsLockedByThis Then
            ' The same user holding the lock elsewhere gets an "already editing" notice. Any other
            ' holder is named with an HTML-encoded login.
            If EDoc.GlobalLock.IsLockedByMe Then
                Return String.Format(Localization.GetResourceString("YOU_ARE_ALREADY_EDITING_EDOCUMENT"), ClearStringFromBadChars(EDoc.Name), EDoc.GlobalLock.LockTime.ToString())
            End If
            Return String.Format(Localization.GetResourceString("EDOCUMENT_IS_EDITING_BY_USER"), ClearStringFromBadChars(EDoc.Name), HttpContext.Current.Server.HtmlEncode(EDoc.GlobalLock.LockedByUser), EDoc.GlobalLock.LockTime.ToString())
        End If
        Return Nothing
    End Function

    Public Shared Sub ClearTempFolder(ByVal Folder As String)
        Try
            If Directory.Exists(Folder) Then
                ' Deletes files in all subfolders but leaves every directory in place. The first
                ' failure stops the remaining deletions and is only logged, never thrown.
                For Each FileName As String In Directory.GetFiles(Folder, "*.*", SearchOption.AllDirectories)
                    File.Delete(FileName)
                Next
            End If
        Catch ex As Exception
            Log.LogException(ex)
        End Try
    End Sub

    Public Shared Function DateTimeTryParse(ByVal Str As String, ByRef Res As DateTime, Optional ByVal WithTime As Boolean = True) As Boolean
        ' Note the swapped argument order: the result goes first and the text second in the
        ' extension call.
        Return WebAccessExtensionMethods.TryParseDateTimeFromJaltavexString(Res, Str, WithTime, Nothing)
    End Function

    ''' <summary>
    ''' Removes the remembered-login and password values from the encoded credentials cookie while
    ''' keeping its other values. The cookie is re-encoded with a one-month expiry and sent back. If
    ''' the cookie is absent or cannot be decoded, nothing is written.
    ''' </summary>
    Private Shared Sub ClearUserCredentialsInCookie(ByVal Page As Page)
        Dim Cookie As HttpCookie = Nothing
        If Page.Request.Cookies("UserCredentials") IsNot Nothing Then
            Try
                Cookie = HttpSecureCookie.Decode(Page.Request.Cookies("UserCredentials"))
            Catch ex As Exception
                Cookie = Nothing
                Log.LogException(ex)
            End Try
        End If
        If Cookie IsNot Nothing Then
            If Not String.IsNullOrEmpty(Cookie("RememberMe")) Then
                Cookie.Values("RememberMe") = Nothing
            End If
            If Not String.IsNullOrEmpty(Cookie("Password")) Then
                Cookie.Values("Password") = Nothing
            End If
            Cookie.Expires = DateTime.Now.AddMonths(1)
            Page.Response.Cookies.Add(HttpSecureCookie.Encode(Cookie))
        End If
    End Sub

    ''' <summary>
    ''' On mobile sessions only, a space is inserted after every run of twenty word characters so
    ''' long unbroken words can wrap. The text is decoded first and re-encoded afterwards. For
    ''' example, a 45-letter word becomes 20, 20 and 5 letters separated by spaces. Desktop sessions
    ''' get the input back unchanged.
    ''' </summary>
    Public Shared Function DivideLongWordsInMobileVersion(ByVal SourceString As String) As String
        Dim Decoded As String = HttpUtility.HtmlDecode(SourceString)
        If IsMobile AndAlso Not String.IsNullOrEmpty(Decoded) Then
            Return HttpUtility.HtmlEncode(Regex.Replace(Decoded, "(\w{20})", "$1 ", RegexOptions.Multiline))
        End If
        Return SourceString
    End Function

    Public Shared Function CutSentence(ByVal SourceString As String, ByVal MaxLength As Integer) As String
        Dim Decoded As String = HttpUtility.HtmlDecode(SourceString)
        If Not String.IsNullOrEmpty(Decoded) AndAlso Decoded.Length > MaxLength Then
            ' Cuts the decoded text at MaxLength and blanks the last, possibly partial, word, so
            ' the text ends with a space before the ellipsis link. For example, ("alpha beta
            ' gamma", 12) gives "alpha beta g", then "alpha beta " plus the link. If the prefix
            ' has no space, only the link remains. Text within the limit is returned as given, not
            ' re-encoded.
            Dim Words As String() = Decoded.Substring(0, MaxLength).Split(" "c)
            Words(Words.Length - 1) = ""
            Return HttpUtility.HtmlEncode(String.Join(" ", Words)) & "<a class=""longString"">&hellip;</a>"
        End If
        Return SourceString
    End Function

    Public Shared Function IsNeedShowRankColumn(ByVal Settings As SearchSettings) As Boolean
        If Settings Is Nothing Then
            Return False
        End If
        ' True only when some search criterion uses a requisite named "Text". Missing settings
        ' mean no rank column.
        Return Not (From crit In Settings.Criterions.Values, req In crit.Requisites Where req.Name = "Text" Select req).FirstOrDefault() Is Nothing
    End Function

    ''' <summary>
    ''' A requisite with a null value gives "". Any exception, such as an unknown requisite name,
    ''' gives DefaultValue. SetRequisiteValues passes the whole %name% token as that default, so
    ''' unknown names stay in the text literally.
    ''' </summary>
    Private Shared Function GetObjectRequisite(ByVal Obj As BaseDataObject, ByVal ReqName As String, ByVal DefaultValue As String) As String
        Dim Result As String
        Try
            Dim Req As API.Requisite = Obj.Requisites(ReqName)
            If Req.IsNull Then
                Return ""
            End If
            Result = Req.Value.ToString()
        Catch ex As Exception
            Result = DefaultValue
        End Try
        Return Result
    End Function

    Public Shared Function SetRequisiteValues(ByVal Expression As String, ByVal Obj As BaseDataObject) As Object
        ' The lazy pattern pairs percent signs from left to right. For example, "%Name% (%X%)" on
        ' an object whose Name is "Doc" and which has no X requisite gives "Doc (%X%)".
        Return Regex.Replace(Expression, "%(.*?)%", Function(M As Match) GetObjectRequisite(Obj, M.Groups(1).Value, M.Value))
    End Function

    Public Shared Function GetAttachmentsCount(ByVal Attachments As IEnumerable(Of BaseDataObject)) As Integer
        ' Desktop sessions always get 0. On mobile, documents, folders, jobs and tasks are
        ' counted, and any other attachment types are not.
        If Not IsMobile Then
            Return 0
        End If
        Return Attachments.Where(Function(Att) Att.Type = ObjectType.EDocument OrElse Att.Type = ObjectType.Folder OrElse Att.Type = ObjectType.Job OrElse Att.Type = ObjectType.Task).Count()
    End Function

    Public Shared Function GetTempFileName(Optional ByVal FileExtension As String = "") As String
        Dim FileName As String
        Dim TempDir As String = WebSession.Context.TempDirectory
        ' The context's temp directory may be virtual, in which case it is mapped to a physical
        ' path first.
        If Not Path.IsPathRooted(TempDir) Then
            TempDir = HttpContext.Current.Server.MapPath(TempDir)
        End If
        ' A GUID in "N" format gives 32 hex digits. The extension may be passed with or without
        ' its dot, so both "txt" and ".txt" give "<guid>.txt".
        FileName = Guid.NewGuid().ToString("N") & If(FileExtension.StartsWith("."), "", ".") & FileExtension
        Return Path.Combine(TempDir, FileName)
    End Function

    Public Shared Function GuessEncoding(ByVal Request As HttpRequest) As String
        ' Tries the original URL first and then the raw URL. The first one TryGuessEncoding can
        ' make readable is returned decoded. If neither can be, the raw URL is returned untouched.
        Dim Candidates As String() = {Request.Url.OriginalString, Request.RawUrl}
        For Each Candidate As String In Candidates
            Dim Result As String = ""
            If TryGuessEncoding(Candidate, Result) Then
                Return Result
            End If
        Next
        Return Candidates.Last()
    End Function

    Public Shared Function TryGuessEncoding(ByVal SourceString As String, ByRef ResultString As String) As Boolean
        ' Text counts as readable when every character is ASCII, a no-break space (160), or one of
        ' the basic Cyrillic letters in the ranges 1040–1071 and 1072–1103.
        Dim IsReadable = Function(S As String) S.All(Function(Ch) AscW(Ch) < 128 OrElse AscW(Ch) = 160 OrElse (Char.ToLower(Ch) >= ChrW(1072) AndAlso Char.ToLower(Ch) <= ChrW(1103)) OrElse (Char.ToLower(Ch) >= ChrW(1040) AndAlso Char.ToLower(Ch) <= ChrW(1071)))
        ' Null or empty input is reported as success and returned as is.
        If String.IsNullOrEmpty(SourceString) Then
            ResultString = SourceString
            Return True
        End If
        ' The first attempt uses the default UTF-8 decoding. If decoding changed the text and left
        ' U+FFFD behind, the bytes were not valid UTF-8, and the source is decoded again as code
        ' page 1251.
        ResultString = HttpUtility.UrlDecode(SourceString)
        If ResultString <> SourceString AndAlso ResultString.IndexOf(ChrW(&HFFFD)) <> -1 Then
            ResultString = HttpUtility.UrlDecode(SourceString, Encoding.GetEncoding(1251))
        End If
        If IsReadable(ResultString) Then
            Return True
        End If
        ' Exception fallbacks make any unmappable character throw instead of silently becoming
        ' '?'. A conversion that loses data is therefore rejected rather than accepted as
        ' readable.
        Dim Win1251 As Encoding = Encoding.GetEncoding(1251, New EncoderExceptionFallback(), New DecoderExceptionFallback())
        Dim Win1252 As Encoding = Encoding.GetEncoding(1252, New EncoderExceptionFallback(), New DecoderExceptionFallback())
        Dim Utf8 As Encoding = Encoding.GetEncoding("UTF-8", New EncoderExceptionFallback(), New DecoderExceptionFallback())
        ' Tries all nine encoder and decoder pairs in the order 1251, 1252 and UTF-8. A mismatched
        ' pair repairs text shown in the wrong encoding. For example, UTF-8 Cyrillic that was read
        ' as 1251 turns readable again after encoding with 1251 and decoding with UTF-8. Pairs
        ' using the same encoding on both sides change nothing and only re-test readability.
        Dim Encoders As Func(Of String, Byte())() = {Function(S As String) Win1251.GetBytes(S), Function(S As String) Win1252.GetBytes(S), Function(S As String) Utf8.GetBytes(S)}
        Dim Decoders As Func(Of Byte(), String)() = {Function(B As Byte()) Win1251.GetString(B), Function(B As Byte()) Win1252.GetString(B), Function(B As Byte()) Utf8.GetString(B)}
        For Each Encoder As Func(Of String, Byte()) In Encoders
            For Each Decoder As Func(Of Byte(), String) In Decoders
                ' The empty Catch clauses mean a pair that cannot represent the text is skipped
                ' and the next pair is tried.
                Try
                    Dim Decoded As String = Decoder(Encoder(ResultString))
                    If IsReadable(Decoded) Then
                        ResultString = Decoded
                        Return True
                    End If
                Catch ex As EncoderFallbackException
                Catch ex As DecoderFallbackException
                End Try
            Next
        Next
        Return False
    End Function

    Public Shared Function ConvertCheckedItemsToLists(Optional ByVal AllowDuplicates As Boolean = False) As List(Of Models.Link)
        Dim Parts As String()
        Dim CheckedItems As Dictionary(Of String, List(Of String))
        Dim Links As New List(Of Models.Link)
        ' Session state holds a dictionary of lists. Each item is a string of the form
        ' "ID;Kind...", such as "12;EDOC".
        CheckedItems = CType(WebSession.Context.Session("CheckedItems"), Dictionary(Of String, List(Of String)))
        For Each Pair As KeyValuePair(Of String, List(Of String)) In CheckedItems
            For Each Item As String In Pair.Value
                Parts = Item.Split(";"c)
                ' Items with fewer than two parts are skipped. The ID must be numeric, or CInt
                ' throws.
                If Parts.Length >= 2 Then
                    ' Unless duplicates are allowed, only the first item with a given ID is kept,
                    ' whatever its kind.
                    If AllowDuplicates OrElse Links.All(Function(LinkModel) Not LinkModel.ID = CInt(Parts(0))) Then
                        Links.Add(New Models.Link(CInt(Parts(0)), Parts(1), ""))
                    End If
                End If
            Next
        Next
        Return Links
    End Function

    Public Shared Function ModelToObjectType(ByVal ContentKind As String) As ObjectType
        ' Matching ignores case, and an unknown kind throws. Together with ObjectTypeToModel this
        ' forms an exact two-way mapping, so a link converted in either direction converts back
        ' unchanged.
        Select Case ContentKind.ToUpper()
            Case "EDOC"
                Return ObjectType.EDocument
            Case "FOL"
                Return ObjectType.Folder
            Case "TASK"
                Return ObjectType.Task
            Case "JOB"
                Return ObjectType.Job
            Case "REF"
                Return ObjectType.Reference
            Case "ANY"
                Return ObjectType.Any
        End Select
        Throw New NotImplementedException("Unknown content kind: " & ContentKind)
    End Function

    Public Shared Function ObjectTypeToModel(ByVal Type As ObjectType) As String
        Select Case Type
            Case ObjectType.EDocument
                Return "EDOC"
            Case ObjectType.Folder
                Return "FOL"
            Case ObjectType.Task
                Return "TASK"
            Case ObjectType.Job
                Return "JOB"
            Case ObjectType.Reference
                Return "REF"
            Case ObjectType.Any
                Return "ANY"
            Case Else
                ' Any object type without a model code throws, including types the content-kind
                ' switch does not cover.
                Throw New NotImplementedException()
        End Select
    End Function

    Public Shared Function ConvertLink_ModelToObject(ByVal Link As Models.Link) As API.Link
        Dim Result As New API.Link()
        Result.ID = Link.ID
        Result.Type = ModelToObjectType(Link.Kind)
        ' The model's CompCode carries the reference name, which only matters for reference links.
        Result.ReferenceName = Link.CompCode
        Return Result
    End Function

    Public Shared Function ConvertLink_ObjectToModel(ByVal Link As API.Link) As Models.Link
        Dim Result As New Models.Link()
        Result.ID = Link.ID
        Result.Kind = ObjectTypeToModel(Link.Type)
        Result.CompCode = Link.ReferenceName
        Return Result
    End Function

    Public Shared Function MakeLinksList(ByVal LinkModels As IEnumerable(Of Models.Link)) As List(Of API.Link)
        Dim Links As New List(Of API.Link)
        For Each LinkModel As Models.Link In LinkModels
            Links.Add(ConvertLink_ModelToObject(LinkModel))
        Next
        Return Links
    End Function

    ''' <summary>
    ''' Replaces the session clipboard with the converted links and marks it as copied rather than
    ''' cut. The paste and bind methods read this buffer when no links are passed in.
    ''' </summary>
    Public Shared Function CopyLinks(ByVal LinkModels As IEnumerable(Of Models.Link)) As Integer
        Dim Links As List(Of API.Link)
        Links = MakeLinksList(LinkModels)
        WebSession.Context.Session("IsCutted") = False
        WebSession.Context.Session("LinksIDBuffer") = Links
        Return Links.Count
    End Function

    Public Shared Function PasteLinksToFolder(ByVal FolderID As Integer, Optional ByVal Links As List(Of API.Link) = Nothing) As Integer
        Dim TargetFolder As Folder
        Dim Count As Integer = 0
        Try
            ' A single link of type Any stands for the folder with that ID. It is expanded into
            ' links for all of that folder's mixed contents, so pasting it copies the folder's
            ' contents rather than the folder.
            If Links IsNot Nothing AndAlso Links.Count = 1 AndAlso Links(0).Type = ObjectType.Any Then
                TargetFolder = WebSession.Context.Folders.GetFolderByID(Links(0).ID)
                Links = New List(Of API.Link)
                For Each Obj As BaseDataObject In TargetFolder.Contents(Folder.FolderContentType.Mixed, Nothing, Nothing, SortCriteria.Name, "", SortDirection.Descending, False, False)
                    Links.Add(New API.Link(Obj))
                Next
            End If
            ' When no usable links were passed, the session clipboard is used. Any failure is
            ' logged and reported as 0 pasted.
            Links = If(Links IsNot Nothing AndAlso Links.Any(), Links, WebSession.Context.Session("LinksIDBuffer"))
            If Links IsNot Nothing Then
                TargetFolder = WebSession.Context.Folders.GetFolderByID(FolderID)
                If TargetFolder IsNot Nothing Then
                    Count = TargetFolder.PasteLinks(Links)
                End If
            End If
        Catch ex As Exception
            Log.LogException(ex)
        End Try
        Return Count
    End Function

    Public Shared Function DeleteLinksFromFolder(ByVal FolderID As Integer, ByVal LinkModels As IEnumerable(Of Models.Link), Optional ByVal UserFilterText As String = "", Optional ByVal UserFilterRequisites As IEnumerable(Of String) = Nothing, Optional ByVal PredefinedFilterName As String = "") As Integer
        Dim TargetFolder As Folder
        Dim Links As List(Of API.Link)
        Dim Count As Integer = 0
        Dim Objects As IEnumerable(Of BaseDataObject)
        Dim Query As ContentQueryChain
        Dim Expressions As IEnumerable(Of FolderFilterExpressionSettings)
        Dim Expression As String
        Dim RequisiteNames As String()
        Dim AllObjects As List(Of BaseDataObject)
        Dim FoldSettings As FolderSettings
        Dim Filter As ObjectsFilter
        Dim SelectAll As Boolean
        Dim FilterSettings As FolderFilterSettings
        Try
            TargetFolder = WebSession.Context.Folders.GetFolderByID(FolderID)
            If TargetFolder IsNot Nothing Then
                ' A single "ALL" link, or a list whose first link is "ANY", means "everything
                ' shown in this folder". The links are then rebuilt from the folder's contents,
                ' applying the same predefined and user filters as the view. Otherwise the given
                ' models are converted directly. An empty list makes the Kind lookup fail, which
                ' lands in the Catch and returns 0.
                If (LinkModels.Count() = 1 AndAlso LinkModels.ElementAtOrDefault(0).Kind = "ALL") OrElse LinkModels.ElementAtOrDefault(0).Kind = "ANY" Then
                    Links = New List(Of API.Link)
                    FoldSettings = Nothing
                    Expressions = Enumerable.Empty(Of FolderFilterExpressionSettings)()
                    Expression = ""
                    Filter = Nothing
                    AllObjects = New List(Of BaseDataObject)
                    SelectAll = True
                    ' By default only the ID requisite is fetched with SelectAll on. A user filter
                    ' adds its own requisites and turns SelectAll off.
                    RequisiteNames = {MainSectionRequisites.REQ_ID}
                    ' Predefined filters are looked up only for task and job folders. Other
                    ' folders are queried without filter expressions.
                    If TargetFolder.ContentType = Folder.FolderContentType.Tasks Then
                        FoldSettings = Settings.Extension.FoldersSettings("task")
                    ElseIf TargetFolder.ContentType = Folder.FolderContentType.Jobs Then
                        FoldSettings = Settings.Extension.FoldersSettings("job")
                    End If
                    If FoldSettings IsNot Nothing Then
                        FilterSettings = FoldSettings.Filters.Where(Function(F) F.Name.Equals(PredefinedFilterName)).FirstOrDefault()
                        If FilterSettings IsNot Nothing Then
                            Expressions = FilterSettings.Expressions
                        End If
                    End If
                    If Not String.IsNullOrEmpty(UserFilterText) Then
                        Filter = New ObjectsFilter(UserFilterRequisites)
                        Filter.FilterValue = UserFilterText
                        RequisiteNames = RequisiteNames.Concat(UserFilterRequisites).ToArray()
                        SelectAll = False
                    End If

                    ' Takes the value of the first expression aimed at subfolders. Subfolders are
                    ' always queried, whatever the folder's content type.
                    Expression = MayBe.[With](MayBe.[With](Expressions, Function(F) F.Where(Function(E) E.ContentType = Folder.FolderContentType.Folders).FirstOrDefault()), Function(V) V.ExpressionValue)
                    Query = TargetFolder.ContentQuery(ObjectType.Folder)
                    Objects = Query.Where(Expression, False).Filter(Filter).Select(RequisiteNames, SelectAll, True)
                    If Objects.Count() > 0 Then
                        AllObjects.AddRange(Objects)
                    End If

                    Expression = MayBe.[With](MayBe.[With](Expressions, Function(F) F.Where(Function(E) E.ContentType = Folder.FolderContentType.Tasks).FirstOrDefault()), Function(V) V.ExpressionValue)
                    ' Tasks, jobs and documents are queried only when the folder holds that type
                    ' or is mixed. Each uses the filter expression for its own content type.
                    If TargetFolder.ContentType = Folder.FolderContentType.Tasks OrElse TargetFolder.ContentType = Folder.FolderContentType.Mixed Then
                        Query = TargetFolder.ContentQuery(ObjectType.Task)
                        Objects = Query.Where(Expression, False).Filter(Filter).Select(RequisiteNames, SelectAll, True)
                        If Objects.Count() > 0 Then
                            AllObjects.AddRange(Objects)
                        End If
                    End If

                    Expression = MayBe.[With](MayBe.[With](Expressions, Function(F) F.Where(Function(E) E.ContentType = Folder.FolderContentType.Jobs).FirstOrDefault()), Function(V) V.ExpressionValue)
                    If TargetFolder.ContentType = Folder.FolderContentType.Jobs OrElse TargetFolder.ContentType = Folder.FolderContentType.Mixed Then
                        Query = TargetFolder.ContentQuery(ObjectType.Job)
                        Objects = Query.Where(Expression, False).Filter(Filter).Select(RequisiteNames, SelectAll, True)
                        If Objects.Count() > 0 Then
                            AllObjects.AddRange(Objects)
                        End If
                    End If

                    Expression = MayBe.[With](MayBe.[With](Expressions, Function(F) F.Where(Function(E) E.ContentType = Folder.FolderContentType.EDocuments).FirstOrDefault()), Function(V) V.ExpressionValue)
                    If TargetFolder.ContentType = Folder.FolderContentType.EDocuments OrElse TargetFolder.ContentType = Folder.FolderContentType.Mixed Then
                        Query = TargetFolder.ContentQuery(ObjectType.EDocument)
                        Objects = Query.Where(Expression, False).Filter(Filter).Select(RequisiteNames, SelectAll, True)
                        If Objects.Count() > 0 Then
                            AllObjects.AddRange(Objects)
                        End If
                    End If

                    ' Every collected object, across all queried types, is turned into a link and
                    ' cut from the folder in one CutLinks call.
                    Objects = AllObjects
                    For Each Obj As BaseDataObject In Objects
                        Links.Add(New API.Link(Obj))
                    Next
                Else
                    Links = MakeLinksList(LinkModels)
                End If
                If Links IsNot Nothing Then
                    Count = TargetFolder.CutLinks(Links)
                End If
            End If
        Catch ex As Exception
            Log.LogException(ex)
        End Try
        Return Count
    End Function

    Public Shared Function BindLinksToReference(ByVal RecordID As Integer, ByVal ReferenceName As String) As Integer
        Dim Links As List(Of API.Link)
        Dim Count As Integer = 0
        Try
            ' Binds the objects in the session clipboard to a reference record. An exception
            ' anywhere, including one part-way through binding, is logged and the method returns
            ' 0, even if some objects were already bound.
            Links = CType(WebSession.Context.Session("LinksIDBuffer"), List(Of API.Link))
            Dim Record As API.ReferenceRecord = WebSession.Context.References.Reference(ReferenceName).GetRecordByID(RecordID, Nothing, DataObjectQueryFlags.None)
            Count = BindLinksToRefRecord(Record, Links)
        Catch ex As Exception
            Log.LogException(ex)
        End Try
        Return Count
    End Function

    Public Shared Function BindLinksToRefRecord(ByVal Record As API.ReferenceRecord, ByVal Links As IEnumerable(Of API.Link)) As Integer
        Dim Count As Integer = 0
        If Record IsNot Nothing AndAlso Links IsNot Nothing Then
            For Each Link As API.Link In Links
                ' Only binds that report True are counted. A Nothing record or link list yields 0.
                If Record.Bind(Link.GetObject(WebSession.Context)) Then
                    Count += 1
                End If
            Next
        End If
        Return Count
    End Function

    Public Shared Function UnBindLinksFromReference(ByVal RecordID As Integer, ByVal ReferenceName As String, ByVal LinkModels As IEnumerable(Of Models.Link)) As Integer
        Dim Links As List(Of API.Link)
        Dim Count As Integer = 0
        Links = Nothing
        ' The record lookup sits outside the Try, so a bad reference name or ID throws to the
        ' caller.
        Dim Record As API.ReferenceRecord = WebSession.Context.References.Reference(ReferenceName).GetRecordByID(RecordID, Nothing, DataObjectQueryFlags.None)
        If Record IsNot Nothing Then
            ' A single "ALL" link means unbinding every object currently bound to the record.
            If LinkModels.Count() = 1 AndAlso LinkModels.ElementAtOrDefault(0).Kind = "ALL" Then
                Links = New List(Of API.Link)
                For Each Obj As BaseDataObject In Record.BoundObjects(Nothing)
                    Links.Add(New API.Link(Obj))
                Next
            Else
                Links = MakeLinksList(LinkModels)
            End If
            ' A failure stops the remaining unbinds but keeps the count gathered so far. Only
            ' unbinds that report True are counted.
            Try
                If Links IsNot Nothing Then
                    For Each Link As API.Link In Links
                        If Record.UnBind(Link.GetObject(WebSession.Context)) Then
                            Count += 1
                        End If
                    Next
                End If
            Catch ex As Exception
                Log.LogException(ex)
            End Try
        End If
        Return Count
    End Function

    Public Shared Function GetObjectByLink(ByVal Link As API.Link) As BaseDataObject
        Dim Ctx As API.Context
        Dim Result As BaseDataObject = Nothing
        Ctx = WebSession.Context
        ' A missing context is the one failure that reaches the caller.
        If Ctx Is Nothing Then
            Throw New InvalidContextException()
        End If
        ' Every other failure, including an unknown link type or a missing reference, is logged
        ' and Nothing is returned.
        Try
            Select Case Link.Type
                Case ObjectType.Job
                    Result = Ctx.Jobs.GetJobByID(Link.ID)
                Case ObjectType.Task
                    Result = Ctx.Tasks.GetTaskByID(Link.ID)
                Case ObjectType.EDocument
                    Result = Ctx.EDocuments.GetDocumentByID(Link.ID)
                Case ObjectType.Folder
                    Result = Ctx.Folders.GetFolderByID(Link.ID)
                Case ObjectType.Reference
                    Dim Ref As API.Reference = Ctx.References.GetReferenceByName(Link.ReferenceName)
                    If Ref IsNot Nothing Then
                        Result = Ref.GetRecordByID(Link.ID, Nothing, DataObjectQueryFlags.None)
                    Else
                        Throw New API.Exceptions.NotFoundException(WebSession.L("ERR_REF_WITH_CODE_NOT_FOUND", Link.ReferenceName))
                    End If
                Case Else
                    Throw New ArgumentException("Invalid Link type: " & Link.Type.ToString())
            End Select
        Catch ex As Exception
            Log.LogException(ex)
        End Try
        Return Result
    End Function

    Public Shared Function PasteLinksToJob(ByVal JobID As Integer, Optional ByVal Links As IEnumerable(Of API.Link) = Nothing) As Integer
        Dim TargetJob As Job = Nothing
        Dim Count As Integer
        Dim IsLocked As Boolean = False
        Dim IsLockedByThis As Boolean = False
        Count = 0
        Try
            ' Falls back to the session clipboard when no links are passed.
            If Links Is Nothing Then
                Links = CType(WebSession.Context.Session("LinksIDBuffer"), IEnumerable(Of API.Link))
            End If
            TargetJob = WebSession.Context.Jobs.GetJobByID(JobID)
            If TargetJob IsNot Nothing AndAlso Links IsNot Nothing Then
                IsLocked = TargetJob.GlobalLock.IsLocked
                IsLockedByThis = TargetJob.GlobalLock.IsLockedByThis
                ' If the job is globally locked by another holder, nothing is attached and 0 is
                ' returned.
                If IsLocked AndAlso Not IsLockedByThis Then
                    Return 0
                End If
                ' The lock is taken only when this holder did not already have it. The Finally
                ' block releases it only in that same case, so a lock held by the caller stays
                ' held.
                If Not IsLockedByThis Then
                    TargetJob.GlobalLock.TryLock()
                End If
                ' Serializes concurrent attach-and-save on the same job object within this
                ' process.
                SyncLock TargetJob
                    For Each Link As API.Link In Links
                        Try
                            ' Each link is attached separately, so one failure is logged and
                            ' skipped without stopping the others. Failed links are not counted.
                            ' The job is saved once after all attachments.
                            TargetJob.Attach(Link)
                            Count += 1
                        Catch ex As Exception
                            Log.LogException(ex)
                        End Try
                    Next
                    TargetJob.Save()
                End SyncLock
            End If
        Catch ex As Exception
            Log.LogException(ex)
        Finally
            If TargetJob IsNot Nothing AndAlso Not IsLockedByThis Then
                TargetJob.GlobalLock.TryUnlock()
            End If
        End Try
        Return Count
    End Function

    Public Shared Function GetLinksFromBuffer() As List(Of API.Link)
        Dim Links As List(Of API.Link) = CType(WebSession.Context.Session("LinksIDBuffer"), List(Of API.Link))
        ' Never returns Nothing: a missing clipboard becomes an empty list.
        If Links Is Nothing Then
            Return Enumerable.Empty(Of API.Link)().ToList()
        End If
        Return Links
    End Function

    ''' <summary>
    ''' Works like PasteLinksToJob: falls back to the clipboard, refuses a task locked by another
    ''' holder, locks and unlocks only when it took the lock itself, and attaches links one by one.
    ''' </summary>
    Public Shared Function PasteLinksToTask(ByVal TaskID As Integer, Optional ByVal Links As IEnumerable(Of API.Link) = Nothing) As Integer
        Dim Count As Integer
        Dim IsLocked, IsLockedByThis As Boolean
        Dim TargetTask As API.Task = Nothing
        IsLocked = False
        IsLockedByThis = False
        Count = 0
        Try
            If Links Is Nothing Then
                Links = CType(WebSession.Context.Session("LinksIDBuffer"), IEnumerable(Of API.Link))
            End If
            TargetTask = WebSession.Context.Tasks.GetTaskByID(TaskID)
            If TargetTask IsNot Nothing AndAlso Links IsNot Nothing Then
                IsLocked = TargetTask.GlobalLock.IsLocked
                IsLockedByThis = TargetTask.GlobalLock.IsLockedByThis
                If IsLocked AndAlso Not IsLockedByThis Then
                    Return 0
                End If
                If Not IsLockedByThis Then
                    TargetTask.GlobalLock.TryLock()
                End If
                SyncLock TargetTask
                    For Each Link As API.Link In Links
                        Try
                            TargetTask.Attach(Link)
                            Count += 1
                        Catch ex As Exception
                            Log.LogException(ex)
                        End Try
                    Next
                    ' A task that has never been saved is not saved here, so its attachments
                    ' remain only on the in-memory task.
                    If Not TargetTask.IsNew Then
                        TargetTask.Save()
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Log.LogException(ex)
        Finally
            If TargetTask IsNot Nothing AndAlso Not IsLockedByThis Then
                TargetTask.GlobalLock.TryUnlock()
            End If
        End Try
        Return Count
    End Function

    Public Shared Function DeleteLinksFromJob(ByVal JobID As Integer, ByVal Links As IEnumerable(Of API.Link), Optional ByRef ErrorMessage As String = "") As Integer
        Dim TargetJob As Job = Nothing
        Dim Count As Integer = 0
        Try
            TargetJob = WebSession.Context.Jobs.GetJobByID(JobID)
            If TargetJob IsNot Nothing Then
                SyncLock TargetJob
                    ' The links must actually be a List. Any other enumerable fails the cast, is
                    ' logged, and gives 0. DetachAll reports its own problems through
                    ' ErrorMessage.
                    Count = TargetJob.DetachAll(CType(Links, List(Of API.Link)), ErrorMessage)
                End SyncLock
            End If
        Catch ex As Exception
            Log.LogException(ex)
        End Try
        Return Count
    End Function

    Public Shared Function DeleteLinksFromJob(ByVal JobID As Integer, ByVal LinkModels As IEnumerable(Of Models.Link)) As Integer
        ' Converts the models with MakeLinksList. The ErrorMessage from the core overload is not
        ' passed back here.
        Return DeleteLinksFromJob(JobID, MakeLinksList(LinkModels))
    End Function

    Public Shared Function DeleteLinksFromTask(ByVal TaskID As Integer, ByVal Links As IEnumerable(Of API.Link), Optional ByRef ErrorMessage As String = "") As Integer
        Dim Count As Integer
        Dim TargetTask As API.Task = Nothing
        Count = 0
        Try
            TargetTask = WebSession.Context.Tasks.GetTaskByID(TaskID)
            If TargetTask IsNot Nothing Then
                SyncLock TargetTask
                    ' Same contract as DeleteLinksFromJob: the links must be a List, and failures
                    ' are logged and return 0.
                    Count = TargetTask.DetachAll(CType(Links, List(Of API.Link)), ErrorMessage)
                End SyncLock
            End If
        Catch ex As Exception
            Log.LogException(ex)
        End Try
        Return Count
    End Function

    Public Shared Function DeleteLinksFromTask(ByVal TaskID As Integer, ByVal LinkModels As IEnumerable(Of Models.Link)) As Integer
        Return DeleteLinksFromTask(TaskID, MakeLinksList(LinkModels))
    End Function

    Public Shared Function PasteLinksToDoc(ByVal EDocID As Integer) As Integer
        Dim Links As List(Of API.Link)
        Dim Count As Integer = 0
        Try
            ' Pastes the session clipboard. Any failure is logged and gives 0.
            Links = CType(WebSession.Context.Session("LinksIDBuffer"), List(Of API.Link))
            Count = PasteLinksToDoc(EDocID, Links)
        Catch ex As Exception
            Log.LogException(ex)
        End Try
        Return Count
    End Function

    Public Shared Function PasteLinksToDoc(ByVal EDocID As Integer, ByVal Links As IEnumerable(Of API.Link)) As Integer
        Dim Count As Integer = 0
        Dim Doc As EDocument
        If Links IsNot Nothing AndAlso Links.Count() > 0 Then
            Doc = WebSession.Context.EDocuments.GetDocumentByID(EDocID)
            If Doc IsNot Nothing Then
                For Each Link As API.Link In Links
                    ' Only document links are bound. Links of other types are ignored silently.
                    ' Each bind that throws is logged and not counted. A bind that does not throw
                    ' is counted.
                    If Link.Type = ObjectType.EDocument Then
                        Try
                            Doc.Bind(WebSession.Context.EDocuments.GetDocumentByID(Link.ID))
                            Count += 1
                        Catch ex As Exception
                            Log.LogException(ex)
                        End Try
                    End If
                Next
            End If
        End If
        Return Count
    End Function

    Public Shared Function DeleteLinksFromDoc(ByVal EDocID As Integer, ByVal LinkModels As IEnumerable(Of Models.Link)) As Integer
        Dim Doc As EDocument = Nothing
        Dim Links As List(Of API.Link)
        Dim Count As Integer = 0
        Try
            ' A single "ALL" link expands to every document bound to this one. Otherwise the
            ' models are converted directly. Non-document links are ignored, and each unbind
            ' failure is logged without stopping the loop.
            If LinkModels.Count() = 1 AndAlso LinkModels.ElementAtOrDefault(0).Kind = "ALL" Then
                Links = New List(Of API.Link)
                Doc = WebSession.Context.EDocuments.GetDocumentByID(EDocID)
                If Doc IsNot Nothing Then
                    For Each BoundDoc As EDocument In Doc.GetBoundDocuments(True, Nothing)
                        Links.Add(New API.Link(BoundDoc))
                    Next
                End If
            Else
                Links = MakeLinksList(LinkModels)
            End If
            If Links IsNot Nothing AndAlso Links.Count > 0 Then
                Doc = WebSession.Context.EDocuments.GetDocumentByID(EDocID)
                If Doc IsNot Nothing Then
                    For Each Link As API.Link In Links
                        If Link.Type = ObjectType.EDocument Then
                            Try
                                Doc.UnBind(WebSession.Context.EDocuments.GetDocumentByID(Link.ID))
                                Count += 1
                            Catch ex As Exception
                                Log.LogException(ex)
                            End Try
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Log.LogException(ex)
        End Try
        Return Count
    End Function

    ''' <summary>
    ''' Encrypts with TripleDES. The 16-byte MD5 digest of a fixed passphrase is used as a two-key
    ''' TripleDES key, and the IV comes from the constants. The text is converted with
    ''' Encoding.Default, the system ANSI code page, and the output is Base64. DecryptString must
    ''' use the same key, IV and encoding. Null or empty input returns Nothing.
    ''' </summary>
    Public Shared Function EncryptString(ByVal str As String) As String
        If Not String.IsNullOrEmpty(str) Then
            Dim Data As Byte() = Encoding.Default.GetBytes(str)
            Dim Des As New TripleDESCryptoServiceProvider()
            Des.Key = New MD5CryptoServiceProvider().ComputeHash(Encoding.Default.GetBytes("<ENCRYPTION_KEY>"))
            Des.IV = Constants.CRYPTO_IVECTOR
            Dim Transform As ICryptoTransform = Des.CreateEncryptor()
            Return Convert.ToBase64String(Transform.TransformFinalBlock(Data, 0, Data.Length))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Invalid Base64 throws FormatException and data that does not decrypt throws
    ''' CryptographicException. Callers such as WSSServerTime catch these.
    ''' </summary>
    Public Shared Function DecryptString(ByVal str As String) As String
        If Not String.IsNullOrEmpty(str) Then
            Dim Data As Byte() = Convert.FromBase64String(str)
            Dim Des As New TripleDESCryptoServiceProvider()
            Des.Key = New MD5CryptoServiceProvider().ComputeHash(Encoding.Default.GetBytes("<ENCRYPTION_KEY>"))
            Des.IV = Constants.CRYPTO_IVECTOR
            Dim Transform As ICryptoTransform = Des.CreateDecryptor()
            Return Encoding.Default.GetString(Transform.TransformFinalBlock(Data, 0, Data.Length))
        End If
        Return Nothing
    End Function

    Public Shared Function ToJSON(ByVal Obj As Object) As String
        Dim SerializerSettings As New JsonSerializerSettings()
        SerializerSettings.StringEscapeHandling = StringEscapeHandling.EscapeHtml
        Return JsonConvert.SerializeObject(Obj, Formatting.None, SerializerSettings)
    End Function

    Public Shared Function FromJSON(Of T)(ByVal JSON As String) As T
        Return JsonConvert.DeserializeObject(Of T)(JSON)
    End Function

    ''' <summary>
    ''' Replaces each whole-word "and", in any case, with "&amp;" unless it lies inside square
    ''' brackets or a double-quoted string. For example, 'a AND "b and c" and [x and y]' becomes 'a
    ''' &amp; "b and c" &amp; [x and y]'.
    ''' </summary>
    Public Shared Function Filterize(ByVal S As String) As String
        Dim IsQuoted As Boolean()
        If S Is Nothing Then
            Return Nothing
        End If
        Dim i As Integer = 0
        ' The array is sized one past the end of the string.
        ReDim IsQuoted(S.Length)
        While i < S.Length
            Dim Ch As Char = S(i)
            IsQuoted(i) = False
            Select Case Ch
                Case "["c
                    ' A bracket section runs to the next ']' with no nesting. An unclosed '['
                    ' marks the rest of the string as quoted.
                    While i < S.Length AndAlso S(i) <> "]"c
                        IsQuoted(i) = True
                        i += 1
                    End While
                    If i < S.Length Then
                        IsQuoted(i) = True
                        i += 1
                    End If
                Case """"c
                    IsQuoted(i) = True
                    i += 1
                    While i < S.Length AndAlso S(i) <> """"c
                        IsQuoted(i) = True
                        ' A backslash also skips the character after it, so \" does not end a
                        ' quoted string.
                        If S(i) = "\"c Then
                            i += 2
                        Else
                            i += 1
                        End If
                    End While
                    If i < S.Length Then
                        IsQuoted(i) = True
                        i += 1
                    End If
                Case Else
                    i += 1
            End Select
        End While
        ' Whether a match counts as quoted depends only on the position of its first character.
        Return Regex.Replace(S, "\band\b", Function(M As Match) If(IsQuoted(M.Index), M.Value, "&"), RegexOptions.IgnoreCase)
    End Function

    Public Shared Function GetFileNameForClient(ByVal FullName As String) As String
        ' Browsers reporting ActiveX support get a name shaped by their major version. Version 6
        ' or lower gets a transliterated name. Version 7 gets a URL-encoded name with spaces,
        ' slashes, commas and semicolons turned into underscores, capped in length. Later versions
        ' get an encoded name with spaces as underscores. Other browsers get a URL-decoded name in
        ' the server code page with the same separators replaced.
        If HttpContext.Current.Request.Browser.ActiveXControls Then
            Dim MajorVersion As Integer = HttpContext.Current.Request.Browser.MajorVersion
            If MajorVersion <= 6 Then
                FullName = Convertors.ConvertToTranslit(FullName)
            ElseIf MajorVersion = 7 Then
                FullName = HttpUtility.UrlPathEncode(FullName).Replace("%20", "_").Replace("/", "_").Replace(",", "_").Replace(";", "_")
                ' Long encoded names are cut so that the result keeps any "(n)" suffix and the
                ' extension. For example, an encoded 200-character name ending "(2).doc" keeps its
                ' first 143 characters, then "...", then "(2).doc", for 153 characters in all.
                If FullName.Length >= 153 Then
                    Dim Ext As String = Path.GetExtension(FullName)
                    Dim NameWithoutExt As String = Path.GetFileNameWithoutExtension(FullName)
                    Dim Suffix As String
                    If NameWithoutExt.Contains("(") Then
                        Suffix = NameWithoutExt.Substring(FullName.LastIndexOf("("))
                    Else
                        Suffix = ""
                    End If
                    Dim Tail As String = Suffix & Ext
                    FullName = FullName.Substring(0, 150 - Tail.Length)
                    ' Cutting back to the last '%' means the cut never leaves a partial %XX escape
                    ' at the end.
                    If FullName.Contains("%") Then
                        FullName = FullName.Substring(0, FullName.LastIndexOf("%"))
                    End If
                    FullName = FullName & "..." & Tail
                End If
            Else
                FullName = HttpUtility.UrlPathEncode(FullName).Replace("%20", "_")
            End If
        Else
            FullName = HttpUtility.UrlDecode(FullName, Encoding.GetEncoding(WebServer.EncodingCodePage)).Replace(" ", "_").Replace("/", "_").Replace(",", "_").Replace(";", "_")
        End If
        Return FullName
    End Function

    Public Shared Function MD5(ByVal FileContents As Byte()) As String
        Dim Provider As New MD5CryptoServiceProvider()
        Dim Builder As New StringBuilder()
        For Each B As Byte In Provider.ComputeHash(FileContents)
            ' Each hash byte becomes two lower-case hex digits, giving 32 characters.
            Builder.Append(B.ToString("x2").ToLower())
        Next
        Return Builder.ToString()
    End Function

    Public Shared Function GetMaximumRequestLength() As Integer
        ' The limit is cached in application state after the first read. MaxRequestLength is
        ' configured in kilobytes, so 4096 becomes 4194304 bytes.
        Dim MaxLength As Integer? = CType(HttpContext.Current.Application("MaxRequestLength"), Integer?)
        If Not MaxLength.HasValue Then
            Dim Section As HttpRuntimeSection = CType(HttpContext.Current.GetSection("system.web/httpRuntime"), HttpRuntimeSection)
            MaxLength = Section.MaxRequestLength * 1024
            HttpContext.Current.Application("MaxRequestLength") = MaxLength
        End If
        Return MaxLength.Value
    End Function

    Public Shared Sub CheckRequestLength()
        ' Compares the request's declared content length in bytes and throws a localized
        ' FILE_TOO_LARGE error that carries the byte limit.
        If HttpContext.Current.Request.ContentLength > GetMaximumRequestLength() Then
            Throw New Exception(WebSession.L("FILE_TOO_LARGE", GetMaximumRequestLength()))
        End If
    End Sub

    Public Shared Function GetFolderCover(ByVal Folder As Folder) As String
        ' Covers are used only when the configuration key has exactly the allowed value. Otherwise
        ' Nothing is returned.
        If WebSession.Context.SBConfiguration(Constants.FOLDERS_COVER_ALLOWED_KEY_NAME, "", True) = Constants.FOLDERS_COVER_ALLOWED_VALUE_YES Then
            Dim Url As Object = Folder.Requisites("URL").Value
            If Not String.IsNullOrEmpty(CStr(Url)) Then
                ' A URL that does not point to doc.asp with a numeric id is returned unchanged as
                ' the cover address. With greedy matching, the digits after the last "id=" in the
                ' URL are used. For example, "doc.asp?a=1&id=42" selects document 42.
                Dim M As Match = Regex.Match(CStr(Url), "doc\.asp\?.*id=(\d+)", RegexOptions.IgnoreCase)
                If Not M.Success Then
                    Return CStr(Url)
                End If
                Dim FileName As String = GenerateFolderCoverFiles(Folder, CInt(M.Groups(1).Value))
                If FileName IsNot Nothing Then
                    ' The cover is served from the folder's own directory, such as
                    ' users/foldercovers/7/index.html for folder 7.
                    Return String.Format("users/foldercovers/{0}/{1}", Folder.ID, FileName)
                End If
            End If
        End If
        Return Nothing
    End Function

    Private Shared Function GenerateFolderCoverFiles(ByVal Folder As Folder, ByVal EDocID As Integer) As String
        Dim Result As String = Nothing
        Dim CoverPath As String
        Dim Doc As EDocument
        Dim Version As EDocumentVersion
        Try
            CoverPath = HttpContext.Current.Server.MapPath("~/users/foldercovers/" & CStr(Folder.ID))
            ' Returns the existing file without touching the document when an index page already
            ' exists and this process generated it less than COVER_CACHE_LIMIT minutes ago. This
            ' check runs outside the lock.
            If File.Exists(Path.Combine(CoverPath, "index.htm")) AndAlso FolderCoverCreatedDate.ContainsKey(Folder.ID) AndAlso DateDiff(DateInterval.Minute, FolderCoverCreatedDate(Folder.ID), Now) < Constants.COVER_CACHE_LIMIT Then
                Return "index.htm"
            End If
            If File.Exists(Path.Combine(CoverPath, "index.html")) AndAlso FolderCoverCreatedDate.ContainsKey(Folder.ID) AndAlso DateDiff(DateInterval.Minute, FolderCoverCreatedDate(Folder.ID), Now) < Constants.COVER_CACHE_LIMIT Then
                Return "index.html"
            End If
            ' Only one cover is regenerated at a time across all folders, because every request
            ' locks the same shared dictionary.
            SyncLock FolderCoverCreatedDate
                Doc = Folder.OwnerContext.EDocuments.GetDocumentByID(EDocID)
                If Doc Is Nothing Then
                    Throw New Exception(WebSession.L("ERR_DOCUMENT_WITH_ID_NOT_FOUND", EDocID))
                End If
                ' Prefers the last version noted "WEBACCESS", then the last actual version, then
                ' the last version of any kind. A document without versions ends in the Catch and
                ' returns Nothing.
                Version = Doc.Versions.LastOrDefault(Function(Ver) Ver.Note = "WEBACCESS")
                If Version Is Nothing Then
                    Version = Doc.Versions.LastOrDefault(Function(Ver) Ver.CurrentLifeStage = EDocumentVersion.LifeStage.Actual)
                    If Version Is Nothing Then
                        Version = Doc.Versions.LastOrDefault()
                        If Version Is Nothing Then
                            Throw New Exception("!Document version not found.")
                        End If
                    End If
                End If
                If Not Directory.Exists(CoverPath) Then
                    Directory.CreateDirectory(CoverPath)
                End If
                ' A version whose editor extension is zip is unpacked as a site. Anything else is
                ' exported as a single HTML page.
                If Version.Editor.Extension.ToLower() = "zip" Then
                    Result = ExportFolderCoverFromZipDocument(Version, CoverPath)
                    If Result Is Nothing Then
                        Throw New Exception("!Invalid folder cover document.")
                    End If
                Else
                    Result = ExportFolderCoverFromHtmlDocument(Version, CoverPath)
                    If Result Is Nothing Then
                        Throw New Exception("!Invalid folder cover document.")
                    End If
                End If
                ' The timestamp is recorded only after a successful export. On failure the
                ' exception is logged, Nothing is returned, and any old timestamp is kept.
                FolderCoverCreatedDate(Folder.ID) = Now
            End SyncLock
        Catch ex As Exception
            Log.LogException(ex)
            Result = Nothing
        End Try
        Return Result
    End Function

    Private Shared Function ExportFolderCoverFromZipDocument(ByVal CoverDocumentVersion As EDocumentVersion, ByVal ExtractPath As String) As String
        Dim Body As EDocumentBody = CoverDocumentVersion.Body
        Dim FileName As String = CStr(CoverDocumentVersion.Document.ID) & ".zip"
        ' The body is exported either to a temp file named after the document ID or to a memory
        ' buffer, depending on its native export target. Both ways are unpacked the same way.
        If Body.ExportTarget(EDocument.ExportMode.View, False) = EDocumentBody.NativeExportTarget.File Then
            Dim TempDir As String = CoverDocumentVersion.Document.OwnerContext.TempDirectory
            If Not Path.IsPathRooted(TempDir) Then
                TempDir = HttpContext.Current.Server.MapPath(TempDir)
            End If
            FileName = Path.Combine(TempDir, FileName)
            Body.ExportToFile(EDocument.ExportMode.View, FileName, False, EDocument.ExportedSignaturesType.None)
            Using Zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(FileName)
                ExtractZipEntries(Zip, ExtractPath)
            End Using
        Else
            Dim Buffer As Byte() = Nothing
            Dim Size As Integer = Body.ExportToBuffer(EDocument.ExportMode.View, FileName, Buffer, False)
            Using Zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(New MemoryStream(Buffer, 0, Size))
                ExtractZipEntries(Zip, ExtractPath)
            End Using
        End If
        Body = Nothing
        ' The archive counts as a cover only if it puts index.htm or index.html at the top level.
        ' index.htm is checked first.
        If File.Exists(Path.Combine(ExtractPath, "index.htm")) Then
            Return "index.htm"
        End If
        If File.Exists(Path.Combine(ExtractPath, "index.html")) Then
            Return "index.html"
        End If
        Return Nothing
    End Function

    Private Shared Sub ExtractZipEntries(ByVal Zip As Ionic.Zip.ZipFile, ByVal ExtractPath As String)
        ' The base path is normalized and given a trailing separator, so a prefix test on a folder
        ' such as "\covers\5\" cannot match a sibling such as "\covers\55\".
        Dim BasePath As String = Path.GetFullPath(ExtractPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        For Each Entry As ZipEntry In Zip
            Dim TargetPath As String = Path.GetFullPath(Path.Combine(BasePath, Entry.FileName))
            ' Entries whose resolved path falls outside the extraction folder, for example
            ' "../x.htm", are skipped. Everything else overwrites existing files without
            ' prompting.
            If TargetPath.StartsWith(BasePath, StringComparison.OrdinalIgnoreCase) Then
                Entry.Extract(ExtractPath, ExtractExistingFileAction.OverwriteSilently)
            End If
        Next
    End Sub

    Private Shared Function ExportFolderCoverFromHtmlDocument(ByVal CoverDocumentVersion As EDocumentVersion, ByVal ExtractPath As String) As String
        Dim FileName As String = Path.Combine(ExtractPath, "index.html")
        Dim Content As String
        Dim Body As EDocumentBody = CoverDocumentVersion.Body
        Body.ExportToFile(EDocument.ExportMode.View, FileName, False, EDocument.ExportedSignaturesType.None)
        Body = Nothing
        Content = File.ReadAllText(FileName)
        ' The exported file is kept only if it contains "<html" followed by whitespace or ">", in
        ' any case. Otherwise it is deleted and Nothing marks the cover as invalid.
        If Regex.IsMatch(Content, "<html[\s>]", RegexOptions.IgnoreCase) Then
            Return "index.html"
        End If
        File.Delete(FileName)
        Return Nothing
    End Function

    Public Shared Function GetCurrentUserJSON() As String
        Dim CurrentUser As User = WebSession.Context.CurrentUser
        ' The JSON property names come from the member names: ID, Login, Name and FullName, plus
        ' Organization and a DefaultCertificate that is always null.
        Return ToJSON(New With {CurrentUser.ID, CurrentUser.Login, CurrentUser.Name, CurrentUser.FullName, .Organization = WebSession.Context.OrgName, .DefaultCertificate = Nothing})
    End Function

    Public Shared Function CheckReferenceCanBeShownInFull(ByVal Name As String, Optional ByVal ThrowError As Boolean = True) As Boolean
        ' A reference is restricted only when the name is non-empty, the reference exists, and it
        ' appears in RestrictedReferences. An empty or unknown name counts as showable. When
        ' restricted, the method throws with the reference caption or returns False, depending on
        ' ThrowError.
        If Not String.IsNullOrEmpty(Name) AndAlso WebSession.Context.References.IsReferenceExist(Name) AndAlso WebSession.Context.References.RestrictedReferences.Contains(Name) Then
            If ThrowError Then
                Throw New NotSupportedException(WebSession.L("ERR_REF_CANNOT_BE_SHOWN_IN_FULL", WebSession.Context.References.Reference(Name).Caption))
            End If
            Return False
        End If
        Return True
    End Function

    Public Shared Function IsReferenceCanBeShownInFull(ByVal Name As String) As Boolean
        ' Same test as CheckReferenceCanBeShownInFull, but it never throws.
        If Not String.IsNullOrEmpty(Name) AndAlso WebSession.Context.References.IsReferenceExist(Name) AndAlso WebSession.Context.References.RestrictedReferences.Contains(Name) Then
            Return False
        End If
        Return True
    End Function

    Public Shared Function CheckOrgIsHidden(ByVal Name As String, Optional ByVal ThrowError As Boolean = True) As Boolean
        ' Applies only to the user groups reference, when the parent-group requisite in its main
        ' section is hidden. Note the polarity: True here means hidden, the reverse of the
        ' reference checks.
        If Name = UserGroupsReference.REFERENCE_NAME AndAlso WebSession.Context.References.Reference(Name).RequisiteRightMode(UserGroupsReference.REQ_PARENT_GROUP, RequisiteDescription.RequisiteSectionNumber.Main) = API.Requisite.RequisiteRightMode.Hidden Then
            If ThrowError Then
                Throw New NotSupportedException(WebSession.L("USER_GROUPS_CANNT_BE_SHOWN_ERROR"))
            End If
            Return True
        End If
        Return False
    End Function

    Public Shared Function GetAdditionalInfo(ByVal RefCode As String, ByVal RecID As Integer) As AdditionalInformation
        Dim SessionKey As String
        Dim TooltipRequisites As List(Of TooltipRequisite)
        Dim Result As New AdditionalInformation()
        ' Tooltip requisites are cached in the session per reference code and record ID. Changes
        ' to the record are not seen again for the rest of the session.
        SessionKey = String.Format("additionalinfo_{0}_{1}", RefCode, RecID)
        TooltipRequisites = CType(WebSession.Context.Session(SessionKey), List(Of TooltipRequisite))
        If TooltipRequisites Is Nothing Then
            TooltipRequisites = WebSession.Context.References.Reference(RefCode).GetAdditionalRequisitesForTooltip(RecID)
            WebSession.Context.Session(SessionKey) = TooltipRequisites
        End If
        For Each TooltipReq As TooltipRequisite In TooltipRequisites
            Dim Info As New AdditionalInformation.RequisiteInfo
            Dim Props As TooltipSettingsWrapper = TooltipReq.Properties
            ' Hidden requisites are skipped. So are reference-typed requisites whose target
            ' reference the user cannot view.
            If TooltipReq.Requisite.Rights <> API.Requisite.RequisiteRightMode.Hidden Then
                If TooltipReq.Requisite.Type <> RequisiteDescription.RequisiteType.Reference OrElse WebSession.Context.References.Reference(TooltipReq.Requisite.Description.ReferenceName).CanView Then
                    ' Entries with an InfoID only serve as ID lookups for hyperlinks and are not
                    ' shown. Image entries are handled in the ElseIf below.
                    If String.IsNullOrEmpty(Props.InfoID) AndAlso Not Props.IsImage Then
                        Dim Caption As String = ""
                        If Not String.IsNullOrEmpty(Props.Caption) Then
                            ' The caption is first looked up as a "#" server resource, then as an
                            ' "@" one. A result still starting with its prefix is treated as not
                            ' found, and the raw caption is used.
                            Caption = WebSession.Context.L("#" & Props.Caption, API.Context.ResourceSources.Server)
                            If Caption.StartsWith("#") Then
                                Caption = WebSession.Context.L("@" & Props.Caption, API.Context.ResourceSources.Server)
                                If Caption.StartsWith("@") Then
                                    Caption = Props.Caption
                                End If
                            End If
                        End If
                        Info.Caption = HttpUtility.HtmlEncode(Caption)
                        Info.Text = HttpUtility.HtmlEncode(TooltipReq.Requisite.DisplayValue)
                        If Props.IsHyperLink Then
                            ' The ID entry's InfoID is built as the ID requisite name, then the
                            ' requisite name, then the reference alias. A link is created only
                            ' when that ID entry has a value. The link targets the real reference
                            ' name when one is set, otherwise the alias.
                            Dim IDName As String = String.Format("{2}{0}{1}", Props.RequisiteName, Props.ReferenceNameAsAlias, MainSectionRequisites.REQ_ID)
                            Dim IDReq As TooltipRequisite = TooltipRequisites.Where(Function(R) R.Properties.InfoID = IDName).FirstOrDefault()
                            If IDReq IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(IDReq.Requisite.Value)) Then
                                Info.Href = String.Format("/reference.aspx?id={0}&compcode={1}", IDReq.Requisite.Value, If(String.IsNullOrEmpty(Props.RealReferenceName), Props.ReferenceNameAsAlias, Props.RealReferenceName))
                            End If
                        End If
                        ' With IgnoreIfDuplicate, an entry is dropped when an earlier entry
                        ' already has the same text.
                        If Not Props.IgnoreIfDuplicate OrElse Not Result.Requisites.Any(Function(R) R.Text = Info.Text) Then
                            Result.Requisites.Add(Info)
                        End If
                    ElseIf Props.IsImage Then
                        Dim ImageHref As String = GetImageHref(TooltipReq.Requisite, RefCode, RecID)
                        If Not String.IsNullOrEmpty(ImageHref) Then
                            Result.Image = ImageHref
                            ' An image entry adds an Info with no caption or text. A later image
                            ' replaces an earlier Result.Image.
                            Result.Requisites.Add(Info)
                        End If
                    End If
                End If
            End If
        Next
        Return Result
    End Function

    Public Shared Function HasCurrentUserAdditionalInfo() As Boolean
        If WebSession.Context IsNot Nothing Then
            Dim SessionKey As String
            Dim UserID As Integer = WebSession.Context.CurrentUser.ID
            ' The answer is cached per session under a key holding the users reference name and
            ' user ID.
            SessionKey = String.Format("HasCurrentUserAdditionalInfo_{0}_{1}", UsersReference.REFERENCE_NAME, UserID)
            Dim HasInfo As Boolean? = CType(WebSession.Context.Session(SessionKey), Boolean?)
            If Not HasInfo.HasValue Then
                Dim Info As AdditionalInformation = GetAdditionalInfo(UsersReference.REFERENCE_NAME, UserID)
                HasInfo = False
                For Each Req As AdditionalInformation.RequisiteInfo In Info.Requisites
                    ' Entries with neither a link nor text, such as those added for images, do not
                    ' count. Without a context the method returns False.
                    If Not String.IsNullOrEmpty(Req.Href) OrElse Not String.IsNullOrEmpty(Req.Text) Then
                        HasInfo = True
                        Exit For
                    End If
                Next
                WebSession.Context.Session(SessionKey) = HasInfo
            End If
            Return HasInfo.Value
        End If
        Return False
    End Function

    Public Shared Function GetCurrentUserImage() As String
        If WebSession.Context IsNot Nothing Then
            Dim SessionKey As String
            Dim UserID As Integer = WebSession.Context.CurrentUser.ID
            SessionKey = String.Format("GetCurrentUserImage_{0}_{1}", UsersReference.REFERENCE_NAME, UserID)
            Dim ImagePath As String = CStr(WebSession.Context.Session(SessionKey))
            If ImagePath Is Nothing Then
                Try
                    ' Maps the user's tooltip image to a disk path and copies it as
                    ' "<name>_16.jpg" into the same folder. The copy is shrunk to fit 16 by 16.
                    ' The return value is built from the temp directory, where GetImageHref writes
                    ' these images, with any "~/" prefix removed.
                    ImagePath = HttpContext.Current.Server.MapPath(GetAdditionalInfo(UsersReference.REFERENCE_NAME, UserID).Image)
                    Dim SmallFileName As String = String.Format("{0}_16.jpg", Path.GetFileNameWithoutExtension(ImagePath))
                    Dim SmallFilePath As String = Path.Combine(Path.GetDirectoryName(ImagePath), SmallFileName)
                    File.Copy(ImagePath, SmallFilePath, True)
                    ResizeImageFile(SmallFilePath, 16, 16)
                    ImagePath = Path.Combine(WebSession.Context.TempDirectory, SmallFileName)
                    If ImagePath.StartsWith("~/") Then
                        ImagePath = ImagePath.Substring(2)
                    End If
                Catch ex As Exception
                    ' A failure, including a user without an image, caches an empty string. The
                    ' small image is then not retried for the rest of the session.
                    ImagePath = ""
                    Log.LogException(ex)
                End Try
                WebSession.Context.Session(SessionKey) = ImagePath
            End If
            Return ImagePath
        End If
        Return Nothing
    End Function

    Private Shared Function GetImageHref(ByVal Requisite As API.Requisite, ByVal RefCode As String, ByVal RecID As Integer) As String
        Dim Bytes As Byte()
        Dim Output As FileStream
        Dim FileName, Result As String
        Dim EmptyResult As String = String.Empty
        Output = Nothing
        If Requisite IsNot Nothing Then
            Dim FilePath, RelativePath As String
            Try
                ' The file name is the hash code of the system code, reference code, requisite
                ' name and record ID, so it may be negative, as in "-123456.jpg". The same
                ' requisite on the same record always maps to the same temp file.
                FileName = CStr(String.Format("{0}{1}{2}{3}", WebSession.Context.SystemCode, RefCode, Requisite.Name, RecID).GetHashCode())
                ' A null requisite value returns Nothing. A missing Requisite object returns an
                ' empty string.
                If Requisite.IsNull Then
                    Return Nothing
                End If
                FileName = String.Format("{0}.jpg", FileName)
                RelativePath = Path.Combine(WebSession.Context.TempDirectory, FileName)
                FilePath = HttpContext.Current.Server.MapPath(RelativePath)
                If RelativePath.StartsWith("~/") Then
                    RelativePath = RelativePath.Substring(2)
                End If
                If File.Exists(FilePath) Then
                    ' A cached file is reused while its creation time is less than IMAGE_CASH_TIME
                    ' minutes old. After that it is deleted and rewritten from the requisite
                    ' bytes.
                    If File.GetCreationTime(FilePath).AddMinutes(Constants.IMAGE_CASH_TIME) > DateTime.Now Then
                        Return RelativePath
                    End If
                    File.Delete(FilePath)
                End If
                Bytes = Requisite.AsBytes
                If Bytes Is Nothing Then
                    Return ""
                End If
                Output = File.Create(FilePath)
                Using Output
                    Output.Write(Bytes, 0, Bytes.Length)
                End Using
                ' Stored images are shrunk to fit within 77 by 88 pixels.
                ResizeImageFile(FilePath, 77, 88)
                Result = RelativePath
            Catch ex As Exception
                Log.LogException(ex)
                Result = ""
            End Try
        Else
            Return EmptyResult
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Resizes the image file in place to fit within the given box while keeping the aspect ratio.
    ''' An image already within the box is left untouched and False is returned. For example, 200 by
    ''' 100 into 77 by 88 gives ScaleX 0.385 and ScaleY 0.88. The smaller scale wins, giving 77 by
    ''' 38, since CInt(38.5) rounds to the even number.
    ''' </summary>
    Private Shared Function ResizeImageFile(ByVal Path As String, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer) As Boolean
        Dim G As Graphics
        Dim ScaleY, ScaleX As Single
        Dim NewHeight, NewWidth As Integer
        Dim Scale As Single
        Using SourceImage As Image = Image.FromFile(Path)
            If SourceImage.Width <= MaxWidth AndAlso SourceImage.Height <= MaxHeight Then
                Return False
            End If
            ScaleX = MaxWidth / Convert.ToSingle(SourceImage.Width)
            ScaleY = MaxHeight / Convert.ToSingle(SourceImage.Height)
            If ScaleX < ScaleY Then
                Scale = ScaleX
            Else
                Scale = ScaleY
            End If
            NewWidth = CInt(SourceImage.Width * Scale)
            NewHeight = CInt(SourceImage.Height * Scale)
            Using Resized As New Bitmap(NewWidth, NewHeight)
                G = Graphics.FromImage(Resized)
                G.InterpolationMode = InterpolationMode.HighQualityBilinear
                G.DrawImage(SourceImage, New Rectangle(0, 0, NewWidth, NewHeight), 0, 0, SourceImage.Width, SourceImage.Height, GraphicsUnit.Pixel)
                G.Dispose()
                ' The source image is disposed before saving because Image.FromFile keeps the file
                ' locked. Saving over the same path would fail while it is open.
                SourceImage.Dispose()
                Resized.Save(Path)
            End Using
        End Using
        Return True
    End Function

    Public Shared Function CheckClosedAndDisabledUser(ByVal User As User) As String
        ' Returns an empty string for an active, open user. Otherwise the message names the user
        ' with HTML-encoded full name and login and ends with CR-LF, so messages for several users
        ' concatenate one per line.
        If Not User.IsClosed AndAlso User.Status <> API.User.UserStatus.Disabled Then
            Return ""
        End If
        Return String.Format(WebSession.L("IT_IS_IMPOSSIBLE_TO_SEND_TASK_TO_CLOSED_USER"), HttpUtility.HtmlEncode(User.FullName), HttpUtility.HtmlEncode(User.Login)) & vbCrLf
    End Function

    Public Shared Function L(ByVal ResourceName As String, ByVal ParamArray Params As Object()) As Object
        Dim Result As String
        Try
            ' Uses the current thread's culture. If the lookup throws, the resource name itself is
            ' used as the text.
            Result = Resources.GetString(ResourceName, Threading.Thread.CurrentThread.CurrentCulture)
        Catch ex As Exception
            Result = ResourceName
        End Try
        ' Formatting happens only when parameters are passed. Without them, braces in the resource
        ' text stay literal.
        If Params IsNot Nothing AndAlso Params.Length > 0 Then
            Return String.Format(Result, Params)
        End If
        Return Result
    End Function

    Private Shared ReadOnly Property Resources() As ResourceManager
        Get
            ' Created on first use from the resource name in the executing assembly.
            If FResourceManager Is Nothing Then
                FResourceManager = New ResourceManager(Constants.RESOURCE_NAME, Reflection.Assembly.GetExecutingAssembly())
            End If
            Return FResourceManager
        End Get
    End Property

    Public Shared Function GetSmallIcon(ByVal LargeIcon As String, Optional ByVal Size As Integer = 16) As String
        Dim Result As String
        ' For example, "folder_32.png" with size 16 becomes "folder_16.png". A name without "_32"
        ' loses everything after its first dot and is forced to png, so "icon.gif" becomes
        ' "icon_16.png".
        If LargeIcon.Contains("_32") Then
            Result = LargeIcon.Replace("_32", String.Format("_{0}", Size))
        Else
            Result = LargeIcon.Split("."c)(0)
            Result &= String.Format("_{0}.png", Size)
        End If
        Return Result
    End Function

    Public Shared Function IsHorizontalTabs(ByVal Request As HttpRequest) As Boolean
        ' Tabs are horizontal only when the cookie is present with the value "1" exactly.
        If Request.Cookies("IsHorizontal") Is Nothing OrElse Request.Cookies("IsHorizontal").Value <> "1" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The output is a four-byte length prefix followed by GZip data. The prefix holds the
    ''' uncompressed UTF-8 byte count in BitConverter byte order. For example, "abc" starts with 3,
    ''' 0, 0, 0 on a little-endian machine. DecompressString relies on this prefix to size its
    ''' buffer.
    ''' </summary>
    Public Shared Function CompressString(ByVal text As String) As Byte()
        Dim Bytes As Byte() = Encoding.UTF8.GetBytes(text)
        Dim MemStream As New MemoryStream()
        ' leaveOpen is True so the memory stream survives when the GZip stream is disposed.
        ' Disposing it is what writes the final compressed block.
        Using Zip As New GZipStream(MemStream, CompressionMode.Compress, True)
            Zip.Write(Bytes, 0, Bytes.Length)
        End Using
        MemStream.Position = 0
        ' VB array declarations give an upper bound, so this creates exactly MemStream.Length
        ' bytes.
        Dim Compressed(CInt(MemStream.Length - 1)) As Byte
        MemStream.Read(Compressed, 0, Compressed.Length)
        ' An upper bound of Length + 3 makes room for the four prefix bytes in front of the
        ' compressed data.
        Dim Result(Compressed.Length + 3) As Byte
        Buffer.BlockCopy(Compressed, 0, Result, 4, Compressed.Length)
        Buffer.BlockCopy(BitConverter.GetBytes(Bytes.Length), 0, Result, 0, 4)
        Return Result
    End Function

    Public Shared Function DecompressString(ByVal compressedData As Byte()) As String
        Dim Result As String
        Using MemStream As New MemoryStream()
            ' Reads the prefix to size the output exactly, then feeds only the compressed part to
            ' the GZip stream.
            Dim Length As Integer = BitConverter.ToInt32(compressedData, 0)
            MemStream.Write(compressedData, 4, compressedData.Length - 4)
            Dim Data(Length - 1) As Byte
            MemStream.Position = 0
            Using Zip As New GZipStream(MemStream, CompressionMode.Decompress)
                Dim Total As Integer = 0
                Dim ReadCount As Integer
                ' GZip reads can return fewer bytes than asked for, so the loop continues until
                ' the buffer is full or the stream ends. An empty original string gives a
                ' zero-length buffer and returns "".
                Do
                    ReadCount = Zip.Read(Data, Total, Data.Length - Total)
                    Total += ReadCount
                Loop While ReadCount > 0 AndAlso Total < Data.Length
            End Using
            Result = Encoding.UTF8.GetString(Data)
        End Using
        Return Result
    End Function

    Public Shared Function GetBrowserLanguage(ByVal Request As HttpRequest) As Object
        Dim Culture As CultureInfo = Nothing
        If Request IsNot Nothing Then
            ' The languages are read from the current context's request; the Request argument only
            ' has to be non-null. Quality weights after ';' are stripped and not used to re-order.
            ' The first language the application accepts wins, and Nothing means none matched.
            Dim Languages As String() = HttpContext.Current.Request.UserLanguages
            If Languages IsNot Nothing AndAlso Languages.Length > 0 Then
                For i As Integer = 0 To Languages.Length - 1
                    Dim Lang As String = Languages(i).Split(";"c)(0)
                    If Application.CheckLanguage(Lang) Then
                        Culture = CultureInfo.CreateSpecificCulture(Lang)
                        Exit For
                    End If
                Next
            End If
        End If
        Return Culture
    End Function

    Public Shared Function Trunc(ByVal Source As String, ByVal N As Integer) As String
        If Source.Length > N Then
            ' Keeps N - 1 characters and adds three dots, so the result is N + 2 characters long.
            ' For example, ("abcdef", 4) gives "abc...".
            Return Source.Substring(0, N - 1) & "..."
        End If
        Return Source
    End Function

    ''' <summary>
    ''' Signature of the callback RenderControl and RenderControlWithScripts invoke once the control
    ''' has been placed in the host form.
    ''' </summary>
    Public Delegate Sub AfterAddMethodDelegate()
    Public Delegate Function LoadUserControlDeledate(ByVal ControlName As String) As Control

End Class
End Namespace
