Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports TelreLor.Foundation.Services

Namespace API

    ''' <summary>
    ''' The application's log: named sources write messages through formatters to file targets.
    ''' A format holds the tokens {timestamp(local:pattern)}, {tab}, {category}, {severity},
    ''' {message} and {dictionary(item format)}, whose item format holds {key} and {value}.
    ''' </summary>
    Public Class LogProxy

        ''' <summary>
        ''' Guards every shared list and the culture. Write holds it across the file appends, so
        ''' lines from concurrent callers land whole and in lock order.
        ''' </summary>
        Private Shared ReadOnly FLock As New Object
        ''' <summary>
        ''' Culture for the timestamp pattern. It stays the current culture of the loading thread
        ''' until Initialize is given a non-null one.
        ''' </summary>
        Private Shared FCulture As CultureInfo = CultureInfo.CurrentCulture
        ''' <summary>
        ''' Formats indexed by formatter ID. Nothing in the class removes entries, so an ID once
        ''' returned stays valid.
        ''' </summary>
        Private Shared ReadOnly FFormatters As New List(Of String)
        ''' <summary>
        ''' Targets as (file name, formatter ID) pairs, indexed by target ID. Like the formats, they
        ''' are only ever appended to.
        ''' </summary>
        Private Shared ReadOnly FTargets As New List(Of KeyValuePair(Of String, Integer))
        ''' <summary>
        ''' Maps a source name to its attached target IDs. Names match without regard to case, so
        ''' "Core" and "core" share targets.
        ''' </summary>
        Private Shared ReadOnly FSources As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Format uses the group that succeeded to tell the three alternatives apart. Pattern
        ''' captures up to the first ")", item up to the first ")}", and name matches only the four
        ''' plain tokens; any other braced text is left as written.
        ''' </summary>
        Private Shared ReadOnly FTokens As New Regex("\{timestamp\(local:(?<pattern>[^)]*)\)\}|\{dictionary\((?<item>.*?)\)\}|\{(?<name>tab|category|severity|message)\}")

        Public Shared Sub Initialize(ConfigFileName As String, Culture As CultureInfo)
            SyncLock FLock
                If Culture IsNot Nothing Then FCulture = Culture
            End SyncLock
        End Sub

        Public Shared Sub AddSource(Name As String)
            SyncLock FLock
                ' Adding a known name again changes nothing, so targets already attached to it are
                ' kept.
                If Not FSources.ContainsKey(Name) Then FSources.Add(Name, New List(Of Integer))
            End SyncLock
        End Sub

        ''' <summary>A formatter of the format; the same format makes one formatter, so a start run again writes each line once.</summary>
        Public Shared Function CreateFormatter(Format As String) As Integer
            SyncLock FLock
                ' Formats compare by exact, case-sensitive text, so "{message}" and "{Message}"
                ' get two IDs.
                If FFormatters.Contains(Format) Then Return FFormatters.IndexOf(Format)
                FFormatters.Add(Format)
                Return FFormatters.Count - 1
            End SyncLock
        End Function

        ''' <summary>A file target; its folder is created when missing, and the same file and format make one target.</summary>
        Public Shared Function CreateTarget(FileName As String, FormatterID As Integer) As Integer
            ' Runs before the lock, so the folder exists before the target is registered; an
            ' existing folder is left as it is.
            Directory.CreateDirectory(Path.GetDirectoryName(FileName))
            SyncLock FLock
                Dim Target As New KeyValuePair(Of String, Integer)(FileName, FormatterID)
                ' KeyValuePair equality compares both the file name, case-sensitively, and the
                ' formatter ID. The same file with another formatter becomes a second target, and
                ' a source attached to both writes each entry twice.
                If FTargets.Contains(Target) Then Return FTargets.IndexOf(Target)
                FTargets.Add(Target)
                Return FTargets.Count - 1
            End SyncLock
        End Function

        Public Shared Sub AttachTarget(Source As String, TargetID As Integer)
            SyncLock FLock
                ' Nesting SyncLock on the same object does not block, since the thread already
                ' holding a Monitor lock may enter it again.
                AddSource(Source)
                ' Attaching the same target twice keeps one entry, so the line is written once.
                If Not FSources(Source).Contains(TargetID) Then FSources(Source).Add(TargetID)
            End SyncLock
        End Sub

        Public Shared Sub LogDebugMsg(Source As String, Message As String, Environments As IDictionary(Of String, String))
            Write(Source, LogMessageSeverityLevel.Debug, Message, Environments)
        End Sub

        Public Shared Sub LogInfo(Source As String, Message As String, Environments As IDictionary(Of String, String))
            Write(Source, LogMessageSeverityLevel.Information, Message, Environments)
        End Sub

        Public Shared Sub LogWarning(Source As String, Message As String, Environments As IDictionary(Of String, String))
            Write(Source, LogMessageSeverityLevel.Warning, Message, Environments)
        End Sub

        Public Shared Sub LogError(Source As String, Message As String, Environments As IDictionary(Of String, String))
            Write(Source, LogMessageSeverityLevel.Error, Message, Environments)
        End Sub

        Public Shared Sub LogFatalError(Source As String, Message As String, Environments As IDictionary(Of String, String))
            Write(Source, LogMessageSeverityLevel.FatalError, Message, Environments)
        End Sub

        Public Shared Sub LogException(Source As String, Ex As Exception, Environments As IDictionary(Of String, String))
            ' Newlines in the exception text become spaces, which keeps the entry, stack trace
            ' included, on one log line.
            Write(Source, LogMessageSeverityLevel.Error, Ex.ToString().Replace(Environment.NewLine, " "), Environments)
        End Sub

        ''' <summary>Writes one line to every target attached to the source; a source with none writes nothing.</summary>
        Friend Shared Sub Write(Source As String, Severity As Object, Message As String, Environments As IDictionary(Of String, String))
            SyncLock FLock
                Dim TargetIDs As List(Of Integer) = Nothing
                ' An unknown source returns before anything is formatted.
                If Not FSources.TryGetValue(Source, TargetIDs) Then Return
                ' Read once, so every target gets the same timestamp for this entry.
                Dim Now = Date.Now
                For Each TargetID In TargetIDs
                    Dim Target = FTargets(TargetID)
                    ' Severity is written through ToString, so an enum value shows its member
                    ' name.
                    Dim Line = Format(FFormatters(Target.Value), Now, Source, Severity.ToString(), Message, Environments)
                    Try
                        ' Each append opens and closes the file, so no handle stays open between
                        ' entries.
                        File.AppendAllText(Target.Key, Line & Environment.NewLine, Encoding.UTF8)
                    Catch ex As IOException
                        ' A log that can't be written must not stop the caller.
                    Catch ex As UnauthorizedAccessException
                    End Try
                Next
            End SyncLock
        End Sub

        Private Shared Function Format(Pattern As String, Time As Date, Category As String, Severity As String,
                                       Message As String, Environments As IDictionary(Of String, String)) As String
            ' Each token is replaced on its own. For example,
            ' "{timestamp(local:HH:mm)}{tab}[{severity}] {message}" at 14:05 for a Warning "Disk
            ' low" gives "14:05", a tab, then "[Warning] Disk low".
            Return FTokens.Replace(Pattern,
                Function(M As Match) As String
                    ' The captured text is a standard or custom date format applied with FCulture.
                    ' An invalid one raises FormatException, which Write does not catch.
                    If M.Groups("pattern").Success Then Return Time.ToString(M.Groups("pattern").Value, FCulture)
                    If M.Groups("item").Success Then
                        If Environments Is Nothing Then Return ""
                        ' The item format is repeated once per dictionary entry, in enumeration
                        ' order, and the results are joined with no separator. For example, item
                        ' "{key}={value};" over a=1, b=2 gives "a=1;b=2;".
                        Return String.Concat(Environments.Select(
                            Function(E) M.Groups("item").Value.Replace("{key}", E.Key).Replace("{value}", E.Value).Replace("{tab}", vbTab)))
                    End If
                    Select Case M.Groups("name").Value
                        Case "tab" : Return vbTab
                        Case "category" : Return Category
                        Case "severity" : Return Severity
                        ' Only "message" reaches this branch, because the name group matches
                        ' nothing else.
                        Case Else : Return Message
                    End Select
                End Function)
        End Function

    End Class

    ''' <summary>A logger that writes through LogProxy under one source.</summary>
    Public Class Logger
        Implements ILogger

        ''' <summary>
        ''' Source under which every entry of this logger is written. A target must be attached to
        ''' it through LogProxy.AttachTarget before anything reaches a file.
        ''' </summary>
        Private ReadOnly FSource As String

        Public Sub New(Source As String)
            FSource = Source
        End Sub

        Public Sub LogMessage(Message As String, SeverityLevel As LogMessageSeverityLevel, Optional Environments As IDictionary(Of String, String) = Nothing) Implements ILogger.LogMessage
            LogProxy.Write(FSource, SeverityLevel, Message, Environments)
        End Sub

        Public Sub LogException(Exception As Exception, SeverityLevel As LogMessageSeverityLevel, Optional Environments As IDictionary(Of String, String) = Nothing) Implements ILogger.LogException
            LogProxy.Write(FSource, SeverityLevel, Exception.ToString().Replace(Environment.NewLine, " "), Environments)
        End Sub

        Public Sub LogActivity(Message As String, ActivityEvent As LogActivityEvent, Optional Environments As IDictionary(Of String, String) = Nothing) Implements ILogger.LogActivity
            ' The activity event takes the place of the severity, so {severity} shows its
            ' ToString.
            LogProxy.Write(FSource, ActivityEvent, Message, Environments)
        End Sub
    End Class

End Namespace
