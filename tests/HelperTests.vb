Imports System.IO
Imports System.Text
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Management
Imports Xunit

Public Class HelperTests

    <Fact>
    Public Sub SecureCookieDecodesBackAndRefusesATamperedValue()
        Site.Run(
            Sub()
                Dim Plain As New HttpCookie("prefs", "tabs=1;name=Jörg") With {.Path = "/app", .HttpOnly = True}
                ' Encode returns a separate cookie, and the plain cookie's value is left as it
                ' was.
                Dim Sent = HttpSecureCookie.Encode(Plain)
                Assert.Equal("tabs=1;name=Jörg", Plain.Value)
                ' The encoded value is upper-case hex of at least 64 characters.
                Assert.Matches("^[0-9A-F]{64,}$", Sent.Value)
                ' Name, Path and HttpOnly carry over to the encoded cookie.
                Assert.Equal({"prefs", "/app", "True"}, {Sent.Name, Sent.Path, CStr(Sent.HttpOnly)})
                ' As the browser sends it back: name and value only.
                Assert.Equal("tabs=1;name=Jörg", HttpSecureCookie.Decode(New HttpCookie("prefs", Sent.Value)).Value)
                ' The hex digit at index 10 is swapped: a 0 becomes 1 and anything else becomes 0.
                ' The tampered value therefore always differs from the one sent.
                Dim Flipped = Sent.Value.Substring(0, 10) & If(Sent.Value(10) = "0"c, "1", "0") & Sent.Value.Substring(11)
                Dim Refused = Assert.Throws(Of Exception)(Function() HttpSecureCookie.Decode(New HttpCookie("prefs", Flipped)))
                ' The exception message quotes the value that failed to decode.
                Assert.Equal("Unable to decode the cookie: " & Flipped, Refused.Message)
            End Sub)
    End Sub

    ''' <summary>
    ''' WSSQuery builds "wss=1&amp;auth=" followed by the encrypted binary form of local time
    ''' shifted by the given minutes. For example, -9 encodes a time nine minutes ago, URL-encoded.
    ''' </summary>
    Private Shared Function WSSQuery(MinutesFromNow As Integer) As String
        Return "wss=1&auth=" & HttpUtility.UrlEncode(Utils.EncryptString(Date.Now.AddMinutes(MinutesFromNow).ToBinary().ToString()))
    End Function

    <Fact>
    Public Sub WSSTimeTokenIsTrustedWithinTenMinutesOnly()
        Site.Run(
            Sub()
                ' The decoded server time lies within 0.1 minutes of nine minutes ago, and that
                ' time is trusted.
                Assert.InRange((Date.Now - Utils.WSSServerTime).TotalMinutes, 8.9, 9.1)
                Assert.True(Utils.IsTrustWSSServerTime)
            End Sub, Query:=WSSQuery(-9), Cookies:="WAUID=wss-fresh")
        ' A token eleven minutes old is refused, and one eleven minutes ahead is refused as well.
        Site.Run(Sub() Assert.False(Utils.IsTrustWSSServerTime), Query:=WSSQuery(-11), Cookies:="WAUID=wss-old")
        Site.Run(Sub() Assert.False(Utils.IsTrustWSSServerTime), Query:=WSSQuery(11), Cookies:="WAUID=wss-ahead")
        ' Once trusted, the session stays trusted.
        Site.Run(Sub() Assert.True(Utils.IsTrustWSSServerTime), Query:=WSSQuery(-11), Cookies:="WAUID=wss-fresh")
        Site.Run(
            Sub()
                ' A token that cannot be decrypted leaves WSSServerTime at Date.MinValue and
                ' untrusted.
                Assert.Equal(Date.MinValue, Utils.WSSServerTime)
                Assert.False(Utils.IsTrustWSSServerTime)
                ' Single requires exactly one WebAccess log file in ~/Logs, and that file holds a
                ' tab-separated Error line.
                Dim Log = File.ReadAllText(Directory.GetFiles(HttpContext.Current.Server.MapPath("~/Logs"), "*.WebAccess.log").Single())
                Assert.Contains("Error" & vbTab & "Unable to decrypt/parse param 'auth' in URL" & vbTab, Log)
            End Sub, Query:="auth=not-a-token", Cookies:="WAUID=wss-bad")
    End Sub

    <Fact>
    Public Sub TextAndURLHelpers()
        Site.Run(
            Sub()
                ' Repeating a mixed Cyrillic and Latin sentence 4000 times gives a long, highly
                ' repetitive text.
                Dim Text = String.Concat(Enumerable.Repeat("Отчёт за май; report for May. ", 4000))
                Dim Packed = Utils.CompressString(Text)
                ' The first four bytes of the packed result hold the UTF-8 byte count of the
                ' original text as an Int32.
                Assert.Equal(Encoding.UTF8.GetByteCount(Text), BitConverter.ToInt32(Packed, 0))
                ' Because the text repeats, it packs to under 2000 bytes.
                Assert.True(Packed.Length < 2000)
                Assert.Equal(Text, Utils.DecompressString(Packed))
                ' The server's code page for en-US is 1250.
                Assert.Equal("R3L832U=", Utils.StrToBase64("Grüße"))
                Assert.Equal("Grüße", Utils.Base64ToStr("R3L832U="))
                ' The result is the standard MD5 digest of "abc" in lower-case hex.
                Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Utils.MD5(Encoding.ASCII.GetBytes("abc")))

                ' Parameter names match case-insensitively.
                Assert.Equal("edit", Utils.GetParamInURL("card.aspx?id=5&Mode=edit", "mode"))
                ' A value runs to the next & and keeps any = inside it.
                Assert.Equal("a=b", Utils.GetParamInURL("card.aspx?q=a=b&id=5", "q"))
                ' xmode does not count as mode, so the default is returned.
                Assert.Equal("none", Utils.GetParamInURL("card.aspx?xmode=edit", "mode", "none"))
                ' The replaced parameter takes the spelling of the name passed in, so mode becomes
                ' Mode.
                Assert.Equal("card.aspx?id=5&Mode=edit", Utils.ChangeParamInURL("card.aspx?id=5&mode=view", "Mode", "edit"))
                ' A missing parameter is appended with & when a query exists, and with ? when it
                ' does not.
                Assert.Equal("card.aspx?id=5&mode=edit", Utils.ChangeParamInURL("card.aspx?id=5", "mode", "edit"))
                Assert.Equal("card.aspx?mode=edit", Utils.ChangeParamInURL("card.aspx", "mode", "edit"))
                ' Removal works at the start, in the middle, for the only parameter (dropping the
                ' ?) and when the parameter is absent.
                Assert.Equal("card.aspx?id=5", Utils.RemoveParamFromURL("card.aspx?mode=view&id=5", "mode"))
                Assert.Equal("card.aspx?a=1&b=2", Utils.RemoveParamFromURL("card.aspx?a=1&mode=v&b=2", "mode"))
                Assert.Equal("card.aspx", Utils.RemoveParamFromURL("card.aspx?mode=v", "mode"))
                Assert.Equal("card.aspx?id=5", Utils.RemoveParamFromURL("card.aspx?id=5", "mode"))
                ' Not Internet Explorer: separators become "_".
                Assert.Equal("My_report__v2_final_x.doc", Utils.GetFileNameForClient("My report, v2;final/x.doc"))
            End Sub)
        ' Under MSIE 6 the name is transliterated and spaces become underscores.
        Site.Run(Sub() Assert.Equal("Otchjot_za_majj_(itog).doc", Utils.GetFileNameForClient("Отчёт за май (итог).doc")),
                 Headers:="User-Agent: Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
        Site.Run(
            Sub()
                ' Under MSIE 7 non-ASCII letters become lower-case percent-encoded UTF-8, and
                ' spaces still become underscores.
                Assert.Equal("%d0%9e%d1%82%d1%87%d1%91%d1%82_(1).doc", Utils.GetFileNameForClient("Отчёт (1).doc"))
                Dim Shortened = Utils.GetFileNameForClient(String.Concat(Enumerable.Repeat("Отчёт ", 20)) & "(2).doc")
                ' A long name is cut and ends with "..." before "(2).doc", giving a length of 140
                ' to 153 characters.
                Assert.Matches("^(%[0-9a-f]{2}|_)+\.\.\.\(2\)\.doc$", Shortened)
                Assert.InRange(Shortened.Length, 140, 153)
            End Sub, Headers:="User-Agent: Mozilla/4.0 (compatible; MSIE 7.0; Windows NT 6.0)")
    End Sub

    <Fact>
    Public Sub StateRightKindTextsTransliterationAndDates()
        Site.Run(
            Sub()
                Assert.Equal("Under control", Converters.WorkStateToLocString(API.CustomWork.WorkState.Controlled))
                Assert.Equal("In progress", Converters.WorkStateToLocString(API.CustomWork.WorkState.Running))
                ' A state value outside the enum gives an empty string.
                Assert.Equal("", Converters.WorkStateToLocString(CType(99, API.CustomWork.WorkState)))
                Assert.Equal("No rights", Converters.RightTypeToString(API.AccessRights.rtNull))
                Assert.Equal("View", Converters.RightTypeToString(API.AccessRights.rtView))
                ' Administrate has no text and gives Nothing.
                Assert.Null(Converters.RightTypeToString(API.AccessRights.Administrate))
                Assert.Equal(API.Folder.FolderContentType.DocComponent, Converters.KindCodeToSBRSEContentKind("e"))
                ' An empty kind code means all components.
                Assert.Equal(API.Folder.FolderContentType.AllComponents, Converters.KindCodeToSBRSEContentKind(""))
                Assert.Equal(API.ObjectType.otTask, Convertors.ContentKindFromString("TASK"))
                ' ContentKindFromString accepts both the upper-case "TASK" and the lower-case
                ' "comp".
                Assert.Equal(API.ObjectType.otComponent, Convertors.ContentKindFromString("comp"))
                ' Transliteration drops * and % and the hard sign, turns spaces into underscores,
                ' and writes щ as shh and я as ja.
                Assert.Equal("Shhit_i_mech_(v.2)_100-ja.txt", Convertors.ConvertToTranslit("Щит и меч* (в.2) 100%-ъя.txt"))
                ' Nothing gives an empty string.
                Assert.Equal("", Convertors.ConvertToTranslit(Nothing))
            End Sub)
        Site.Run(
            Sub()
                Dim Folder = TestUser.SignIn("admin", "admin").Folders.GetFolderByID(1013)
                ' InitCulture runs before formatting, and the expected texts follow en-US formats.
                Localization.InitCulture()
                ' A date with a time of day prints the time as well. A requisite that is not a
                ' date prints as an empty string.
                Assert.Equal("11/2/2026 9:00:00 AM", Convertors.FormatDateRequisite(Folder.Requisites("Created")))
                Assert.Equal("", Convertors.FormatDateRequisite(Folder.Requisites("Name")))
                Dim Created = Folder.Requisites("Created").Value
                Try
                    ' A midnight value prints the date alone. The original value is put back in
                    ' Finally even when the assertion fails.
                    Folder.Requisites("Created").Value = New Date(2026, 11, 2)
                    Assert.Equal("11/2/2026", Convertors.FormatDateRequisite(Folder.Requisites("Created")))
                Finally
                    Folder.Requisites("Created").Value = Created
                End Try
            End Sub, Cookies:=TestUser.SessionCookie("admin"))
    End Sub

End Class
