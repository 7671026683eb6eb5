' Stand-in for TelreLor.Foundation.Services, part of the maker's general library TelreLor.Foundation, which can't
' be had: the logger interface that the library's components write through (LogAdapter and API.Logger implement it) and
' its severity and activity enums.
Imports System.Collections.Generic

Namespace TelreLor.Foundation.Services

    Public Enum LogMessageSeverityLevel
        Debug
        Information
        Warning
        [Error]
        FatalError
    End Enum

    Public Enum LogActivityEvent
        Start
        [Stop]
        [Resume]
        Suspend
        Transfer
    End Enum

    Public Interface ILogger
        Sub LogMessage(Message As String, SeverityLevel As LogMessageSeverityLevel, Optional environments As IDictionary(Of String, String) = Nothing)
        Sub LogException(Exception As Exception, SeverityLevel As LogMessageSeverityLevel, Optional environments As IDictionary(Of String, String) = Nothing)
        Sub LogActivity(Message As String, activityEvent As LogActivityEvent, Optional environments As IDictionary(Of String, String) = Nothing)
    End Interface

End Namespace
