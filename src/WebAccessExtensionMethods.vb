Imports System.Globalization
Imports System.Runtime.CompilerServices

Public Module WebAccessExtensionMethods

    ''' <summary>
    ''' Parses a date written the JALTAVEX way, day first: dd.MM.yyyy, with HH:mm[:ss] after it
    ''' when WithTime. Culture gives the calendar; Nothing means the invariant one.
    ''' </summary>
    <Extension()>
    Public Function TryParseDateTimeFromJaltavexString(ByRef Result As DateTime, Text As String, WithTime As Boolean, Culture As CultureInfo) As Boolean
        Dim Formats = If(WithTime, {"dd.MM.yyyy HH:mm:ss", "dd.MM.yyyy HH:mm", "dd.MM.yyyy"}, {"dd.MM.yyyy"})
        Return DateTime.TryParseExact(If(Text, "").Trim(), Formats, If(Culture, CultureInfo.InvariantCulture), DateTimeStyles.None, Result)
    End Function

End Module
