''' <summary>
''' Serves a downloadable ".isb" text file that describes a component chosen by the request URL.
''' GetCompTypeByURL matches the URL path against page names attached to SiteCompType fields.
''' Build_ISBFile takes the resulting type, parses the query with GetUrlParams and writes one
''' "Name=value" line per setting. ToFileName derives the download name from the "id" parameter, and
''' WriteAdditionalParams appends more query values only for types addressed by ID. Build_ISBFile
''' ends the request, so nothing may be written to the response after it returns.
''' </summary>
Public Class HyperLink
  ''' <summary>
  ''' Returns the first enum field, in the order GetFields yields them, whose page name follows a
  ''' "/" in the lowercased raw URL, and skips fields without the attribute. Attr receives that
  ''' field's attribute. With no match, Attr is set to an empty, False attribute and ctUnknown is
  ''' returned, so callers can always read Attr.
  ''' </summary>
  Public Shared Function GetCompTypeByURL(ByVal context As Web.HttpContext, ByRef Attr As SiteCompTypeAttribute) As SiteCompType
    Dim Path = context.Request.RawUrl.ToLower
    Dim fld As Reflection.FieldInfo
    For Each fld In GetType(SiteCompType).GetFields
      Attr = CType(Attribute.GetCustomAttribute(fld, GetType(SiteCompTypeAttribute)), SiteCompTypeAttribute)
      If Attr IsNot Nothing AndAlso Path.Contains("/" & Attr.PageName) Then
        Return CType([Enum].ToObject(GetType(SiteCompType), fld.GetRawConstantValue), SiteCompType)
      End If
    Next
    Attr = New SiteCompTypeAttribute("", False)
    Return SiteCompType.ctUnknown
  End Function

  ''' <summary>
  ''' Wraps the query in "&amp;" on both ends so every pair sits between two "&amp;". A key runs
  ''' from an "&amp;" to the next "=". A value runs to the next "&amp;", or to the closing quote if
  ''' it starts with a double quote, so quoted values may contain "&amp;". Keys are lowercased and a
  ''' repeated key keeps its last value. Example: ?Id=5&amp;x&amp;f="a&amp;b" yields id=5 and
  ''' f=a&amp;b, and x is dropped.
  ''' </summary>
  Private Shared Function GetUrlParams(ByVal context As Web.HttpContext) As Dictionary(Of String, String)
    GetUrlParams = New Dictionary(Of String, String)

    Dim Url As String = Management.Utils.GuessEncoding(context.Request)
    If Url.IndexOf("?") <> -1 Then
      Url = "&" & Url.Substring(Url.IndexOf("?") + 1) & "&"

      Dim pos As Integer
      Dim key As String
      Dim value As String
      Dim i As Integer = 0
      While i < Url.Length
        If Url.Chars(i) = "&" Then
          pos = Url.IndexOf("=", i)
          ' A parameter without "=" before the next "&" has no value and is skipped.
          If pos <> -1 AndAlso pos < Url.IndexOf("&", i + 1) Then
            key = Url.Substring(i + 1, pos - i - 1)
            i = pos + 1
            If Url.Chars(i) = """" Then
              pos = Url.IndexOf("""", i + 1)
              value = Url.Substring(i + 1, pos - i - 1)
              i = pos + 1
            Else
              pos = Url.IndexOf("&", i)
              value = Url.Substring(i, pos - i)
              i = pos
            End If
            GetUrlParams.Item(key.ToLower) = value
          Else
            i += 1
          End If
        Else
          i += 1
        End If
      End While
    End If
  End Function

  ''' <summary>
  ''' Replaces each character the platform forbids in file names with "_" and keeps the length, so
  ''' on Windows "a:b?" becomes "a_b_".
  ''' </summary>
  Private Shared Function ToFileName(ByVal value As String) As String
    Dim invalidChars = IO.Path.GetInvalidFileNameChars
    Dim result As New System.Text.StringBuilder(value.Length)
    For Each c As Char In value
      If Array.IndexOf(invalidChars, c) >= 0 Then
        result.Append("_"c)
      Else
        result.Append(c)
      End If
    Next
    Return result.ToString
  End Function

  ''' <summary>
  ''' Writes the mapped keys first under their output names, e.g. "hid" as "HighRefID", and then any
  ''' other key as it stands. Six reserved keys and the mapped ones are left out of the second pass,
  ''' so no setting appears twice. The lowercase mapping keys match because GetUrlParams lowercases
  ''' every key.
  ''' </summary>
  Private Shared Sub WriteAdditionalParams(ByVal context As Web.HttpContext, ByVal Params As Dictionary(Of String, String))
    Dim ParamsToWrite As New Dictionary(Of String, String)
    ParamsToWrite.Item("from") = "AddFrom"
    ParamsToWrite.Item("where") = "AddWhere"
    ParamsToWrite.Item("mode") = "Mode"
    ParamsToWrite.Item("showall") = "ShowAll"
    ParamsToWrite.Item("tacc") = "TypeAcc"
    ParamsToWrite.Item("date") = "Date"
    ParamsToWrite.Item("ofid") = "OurFirmID"
    ParamsToWrite.Item("hid") = "HighRefID"
    ParamsToWrite.Item("sid") = "SourceDocID"
    ParamsToWrite.Item("did") = "DestDocID"
    ParamsToWrite.Item("aid") = "AccountID"
    ParamsToWrite.Item("bid") = "BaseCurrencyID"
    ParamsToWrite.Item("tid") = "TransCurrencyID"
    ParamsToWrite.Item("harefid") = "HighAccountRefID"
    ParamsToWrite.Item("arefid") = "AccountRefID"

    For Each item In ParamsToWrite
      If Params.ContainsKey(item.Key) Then
        context.Response.Write(item.Value & "=" & Web.HttpUtility.HtmlEncode(Params.Item(item.Key)) & vbCrLf)
      End If
    Next
    For Each item In Params
      If item.Key.ToLower <> "platform" AndAlso
         item.Key.ToLower <> "sys" AndAlso
         item.Key.ToLower <> "compcode" AndAlso
         item.Key.ToLower <> "id" AndAlso
         item.Key.ToLower <> "hl" AndAlso
         item.Key.ToLower <> "view" AndAlso
         ParamsToWrite.ContainsKey(item.Key.ToLower) = False Then
        context.Response.Write(item.Key & "=" & Web.HttpUtility.HtmlEncode(item.Value) & vbCrLf)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Output order is headers, Version, SystemCode, ComponentType, an optional ComponentCode, ID and
  ''' ViewCode. The file name comes from the sanitized "id", or from the current tick count when
  ''' "id" is absent or empty. Only "platform=5" gives ISB5, and a missing "sys" falls back to the
  ''' configured system code.
  ''' </summary>
  Public Shared Sub Build_ISBFile(ByVal CompType As SiteCompType, ByVal context As Web.HttpContext)
    Dim Params = GetUrlParams(context)
    Dim ID As String
    Dim FileName As String
    If Params.ContainsKey("id") AndAlso
       String.IsNullOrEmpty(Params.Item("id")) = False Then
      ID = Params.Item("id")
      FileName = ToFileName(ID)
    Else
      ID = ""
      FileName = Now.Ticks.ToString
    End If

    context.Response.ContentEncoding = System.Text.Encoding.GetEncoding(WebServer.EncodingCodePage)
    context.Response.ContentType = "application/octet-stream"
    context.Response.AddHeader("Content-Disposition", "inline; filename=""" & FileName & ".isb""")

    Dim Platform As String
    If Params.ContainsKey("platform") AndAlso Params.Item("platform") = "5" Then
      Platform = "ISB5"
    Else
      Platform = "ISB7"
    End If
    context.Response.Write("Version=" & Platform & vbCrLf)

    Dim SysCode As String
    If Params.ContainsKey("sys") AndAlso
       String.IsNullOrEmpty(Params.Item("sys")) = False Then
      SysCode = Web.HttpUtility.HtmlEncode(Params.Item("sys"))
    Else
      SysCode = API.Application.SBConfiguration("MB_ACurrentSysCode", "", True)
    End If
    context.Response.Write("SystemCode=" & SysCode & vbCrLf)

    context.Response.Write("ComponentType=" & CType(CompType, Integer) & vbCrLf)

    Dim CompByID As Boolean
    ' Reports, scripts and references always count as addressed by ID, while ctEDocument, ctJob,
    ' ctNotice and ctControlJob count only on ISB5. Only these types get WriteAdditionalParams
    ' output.
    If CompType = SiteCompType.ctReport OrElse _
       CompType = SiteCompType.ctScript OrElse _
       CompType = SiteCompType.ctReference OrElse _
       (Platform = "ISB5" AndAlso _
        (CompType = SiteCompType.ctEDocument OrElse _
         CompType = SiteCompType.ctJob OrElse _
         CompType = SiteCompType.ctNotice OrElse _
         CompType = SiteCompType.ctControlJob _
        ) _
       ) Then
      CompByID = True
    Else
      CompByID = False
    End If

    If Params.ContainsKey("compcode") AndAlso
       String.IsNullOrEmpty(Params.Item("compcode")) = False Then
      context.Response.Write("ComponentCode=" & Web.HttpUtility.HtmlEncode(Params.Item("compcode").Replace("%20", " ")) & vbCrLf)
    End If
    context.Response.Write("ID=" & Web.HttpUtility.HtmlEncode(ID) & vbCrLf)

    Dim View As String
    If Params.ContainsKey("view") Then
      View = Web.HttpUtility.HtmlEncode(Params.Item("view"))
    Else
      View = ""
    End If
    context.Response.Write("ViewCode=" & View & vbCrLf)

    If CompByID Then
      WriteAdditionalParams(context, Params)
    End If

    ' CompleteRequest skips the remaining pipeline stages, so no page output follows the file
    ' content.
    context.Response.Flush()
    context.ApplicationInstance.CompleteRequest()
  End Sub
End Class
