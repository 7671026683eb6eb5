' Converts strings to API object types, builds ASCII-only names by replacing characters through a
' shared lookup table, and formats date requisites for display. The table is filled on the first
' ConvertToTranslit call and is only read after that.
Imports API = TelreLor.WebAccess.API

Namespace Management
  Public Class Convertors
    ''' <summary>
    ''' Matching ignores case, and unknown strings give otComponent.
    ''' </summary>
    Public Shared Function ContentKindFromString(ByVal kind As String) As API.ObjectType

      Select Case kind.ToLower
        Case "edoc" : Return API.ObjectType.otEDocument
        Case "fol" : Return API.ObjectType.otFolder
        Case "job" : Return API.ObjectType.otJob
        Case "ref" : Return API.ObjectType.otReference
        Case "task" : Return API.ObjectType.otTask
        Case Else : Return API.ObjectType.otComponent
      End Select
    End Function

#Region "ConvertToTranslit"
    ''' <summary>
    ''' Maps a character to its replacement string, and an empty string drops the character.
    ''' Characters absent from the table fall to ConvertToTranslit's fallback rule.
    ''' </summary>
    Private Shared ReadOnly charFilter As New Dictionary(Of Char, String)

    ''' <summary>
    ''' Clears first so that a rebuild never mixes in old entries. Its only caller is
    ''' ConvertToTranslit, which calls it under the lock and only while the table is empty.
    ''' </summary>
    Private Shared Sub InitConverterToTranslit()
      charFilter.Clear()

      ' Punctuation that is unsafe in names becomes "_". The dot and parentheses map to
      ' themselves, so they are kept, and "*" is dropped.
      charFilter.Item("^"c) = "_"
      charFilter.Item(":"c) = "_"
      charFilter.Item("["c) = "_"
      charFilter.Item("/"c) = "_"
      charFilter.Item("\"c) = "_"
      charFilter.Item("]"c) = "_"
      charFilter.Item("?"c) = "_"
      charFilter.Item("@"c) = "_"
      charFilter.Item("#"c) = "_"
      charFilter.Item(ControlChars.Quote) = "_"
      charFilter.Item("'"c) = "_"
      charFilter.Item("."c) = "."
      charFilter.Item("("c) = "("
      charFilter.Item(")"c) = ")"
      charFilter.Item("*"c) = String.Empty
      charFilter.Item(" "c) = "_"

      ' Each code point below maps to a Latin spelling of one to three letters. Two in the
      ' lowercase block and two in the uppercase block map to an empty string, so they vanish from
      ' the result.
      charFilter.Item(ChrW(1072)) = "a"
      charFilter.Item(ChrW(1073)) = "b"
      charFilter.Item(ChrW(1074)) = "v"
      charFilter.Item(ChrW(1075)) = "g"
      charFilter.Item(ChrW(1076)) = "d"
      charFilter.Item(ChrW(1077)) = "e"
      charFilter.Item(ChrW(1105)) = "jo"
      charFilter.Item(ChrW(1078)) = "zh"
      charFilter.Item(ChrW(1079)) = "z"
      charFilter.Item(ChrW(1080)) = "i"
      charFilter.Item(ChrW(1081)) = "jj"
      charFilter.Item(ChrW(1082)) = "k"
      charFilter.Item(ChrW(1083)) = "l"
      charFilter.Item(ChrW(1084)) = "m"
      charFilter.Item(ChrW(1085)) = "n"
      charFilter.Item(ChrW(1086)) = "o"
      charFilter.Item(ChrW(1087)) = "p"
      charFilter.Item(ChrW(1088)) = "r"
      charFilter.Item(ChrW(1089)) = "s"
      charFilter.Item(ChrW(1090)) = "t"
      charFilter.Item(ChrW(1091)) = "u"
      charFilter.Item(ChrW(1092)) = "f"
      charFilter.Item(ChrW(1093)) = "kh"
      charFilter.Item(ChrW(1094)) = "c"
      charFilter.Item(ChrW(1095)) = "ch"
      charFilter.Item(ChrW(1096)) = "sh"
      charFilter.Item(ChrW(1097)) = "shh"
      charFilter.Item(ChrW(1098)) = String.Empty
      charFilter.Item(ChrW(1099)) = "y"
      charFilter.Item(ChrW(1100)) = String.Empty
      charFilter.Item(ChrW(1101)) = "eh"
      charFilter.Item(ChrW(1102)) = "ju"
      charFilter.Item(ChrW(1103)) = "ja"

      charFilter.Item(ChrW(1040)) = "A"
      charFilter.Item(ChrW(1041)) = "B"
      charFilter.Item(ChrW(1042)) = "V"
      charFilter.Item(ChrW(1043)) = "G"
      charFilter.Item(ChrW(1044)) = "D"
      charFilter.Item(ChrW(1045)) = "E"
      charFilter.Item(ChrW(1025)) = "Jo"
      charFilter.Item(ChrW(1046)) = "Zh"
      charFilter.Item(ChrW(1047)) = "Z"
      charFilter.Item(ChrW(1048)) = "I"
      charFilter.Item(ChrW(1049)) = "Jj"
      charFilter.Item(ChrW(1050)) = "K"
      charFilter.Item(ChrW(1051)) = "L"
      charFilter.Item(ChrW(1052)) = "M"
      charFilter.Item(ChrW(1053)) = "N"
      charFilter.Item(ChrW(1054)) = "O"
      charFilter.Item(ChrW(1055)) = "P"
      charFilter.Item(ChrW(1056)) = "R"
      charFilter.Item(ChrW(1057)) = "S"
      charFilter.Item(ChrW(1058)) = "T"
      charFilter.Item(ChrW(1059)) = "U"
      charFilter.Item(ChrW(1060)) = "F"
      charFilter.Item(ChrW(1061)) = "Kh"
      charFilter.Item(ChrW(1062)) = "C"
      charFilter.Item(ChrW(1063)) = "Ch"
      charFilter.Item(ChrW(1064)) = "Sh"
      charFilter.Item(ChrW(1065)) = "Shh"
      charFilter.Item(ChrW(1066)) = String.Empty
      charFilter.Item(ChrW(1067)) = "Y"
      charFilter.Item(ChrW(1068)) = String.Empty
      charFilter.Item(ChrW(1069)) = "Eh"
      charFilter.Item(ChrW(1070)) = "Ju"
      charFilter.Item(ChrW(1071)) = "Ja"
    End Sub

    ''' <summary>
    ''' Null or empty input returns "". For example, "Report #2 (v1).xml" gives
    ''' "Report__2_(v1).xml", because space and "#" become "_" while letters, digits, parentheses
    ''' and the dot survive.
    ''' </summary>
    Public Shared Function ConvertToTranslit(ByVal Str As String) As String
      ' The table is built lazily, because it is empty until the first call. Callers wait for a
      ' build under way, so none reads a partly filled table.
      SyncLock charFilter
        If charFilter.Count = 0 Then
          InitConverterToTranslit()
        End If
      End SyncLock

      If String.IsNullOrEmpty(Str) Then
        Return ""
      Else
        Dim resStr As New System.Text.StringBuilder
        Dim c As Char
        For Each c In Str
          ' A table entry always wins. Otherwise a character is kept only if its uppercase form
          ' lies between "A" and "Z", or if it is a digit or "-".
          If charFilter.ContainsKey(c) Then
            resStr.Append(charFilter(c))
          Else
            'If you add char in your string - new char will be ignoring!
            If (c.ToString.ToUpper >= "A" AndAlso c.ToString.ToUpper <= "Z") OrElse (c >= "0" AndAlso c <= "9") OrElse (c = "-") Then
              resStr.Append(c)
            End If
          End If
        Next
        Return resStr.ToString
      End If
    End Function
#End Region

    ''' <summary>
    ''' Returns "" for null or non-date requisites. A value at exactly midnight shows as the short
    ''' date alone, because its TimeOfDay.TotalSeconds is 0. A value one second later also shows the
    ''' time, formatted by the current culture.
    ''' </summary>
    Public Shared Function FormatDateRequisite(ByVal req As API.Requisite) As String
      Dim result As String = ""

      If req.IsNull = False AndAlso _
         req.Type = API.RequisiteDescription.RequisiteType.Date Then
        Dim dt = CDate(req.Value)
        If dt.TimeOfDay.TotalSeconds = 0 Then
          result = dt.ToShortDateString
        Else
          result = dt.ToString(System.Threading.Thread.CurrentThread.CurrentCulture)
        End If
      End If

      Return result
    End Function
  End Class
End Namespace
