Imports System.Text
Imports System.Web
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management

Namespace Diagnostics
    ''' <summary>
    ''' Timing and classification for one request, written as one tab-separated log line.
    ''' </summary>
    Public Class RequestTraceEntry
        Public StartTime As DateTime
        Public Host As String
        Public RequestUrl As String
        Public RequestHttpMethod As String
        Public LastOperation As ProfilingOperation
        Public LastOperationParams As List(Of String) = Nothing

        Public Sub New()
            ResetOperation()
        End Sub

        Public Function NewOperation(Operation As ProfilingOperation) As List(Of String)
            Me.LastOperation = Operation
            ' The list gets one "" per ProfilingOperationParam value (names sharing a value share a
            ' slot). Indexed writes therefore stay in range, and unset slots log as empty fields.
            LastOperationParams = New List(Of String)
            For Each ParamValue In System.Enum.GetValues(GetType(ProfilingOperationParam)).Cast(Of Integer).Distinct()
                LastOperationParams.Add("")
            Next ParamValue
            Return LastOperationParams
        End Function

        Public Sub ResetOperation()
            NewOperation(ProfilingOperation.poUnknown)
        End Sub

        Public Overrides Function ToString() As String
            Dim Duration = CInt(Math.Round((DateTime.Now - StartTime).TotalMilliseconds))
            ' Requests of 10 ms or less return "" and are neither parsed nor logged. Math.Round
            ' rounds halves to even, so 10.5 ms gives 10 and is skipped, while 10.6 ms gives 11
            ' and is logged.
            If Duration <= 10 Then Return ""

            Dim sb As New StringBuilder

            ' Classification happens here, at logging time, and reads HttpContext.Current. It only
            ' works while a request context is present.
            RequestParser.Parse(Me, HttpContext.Current.Request)

            sb.Append(StartTime.ToString("dd.MM.yyyy")) '1 (problDate)
            sb.Append(vbTab)
            sb.Append(StartTime.ToString("HH:mm:ss")) '2 (problTime)
            sb.Append(vbTab)
            sb.Append(Application.SystemCode) '3 (problSystem) 
            sb.Append(vbTab)
            sb.Append(Host) '4 (problStation) 
            sb.Append(vbTab)
            sb.Append(If(WebSession.Context Is Nothing, "", WebSession.Context.CurrentUser.Name)) '5 (problUserName) имя пользователя, с перс. данными
            sb.Append(vbTab)
            '6 (problUChoiceOID) -- не используется
            sb.Append(vbTab)
            sb.Append(Duration) '7 (problDuration) длительность в миллисекундах
            sb.Append(vbTab)
            sb.Append("peCompleted") '8 (problResult) -- всегда peCompleted
            sb.Append(vbTab)
            sb.Append(LastOperation.ToString) '9 (problOperation) название операции
            sb.Append(vbTab)
            '10 (problOperation2) подоперация -- не используется
            sb.Append(vbTab)
            sb.Append(String.Join(vbTab, LastOperationParams)) '11 (problDocKindPassport) 
            ' "Mobile" is appended to the last parameter field with no tab before it.
            sb.Append(If(Utils.IsMobile, "Mobile", ""))
            sb.Append(vbTab)
            sb.Append(RequestHttpMethod) '12 дополнительный параметр
            sb.Append(" ")
            sb.Append(RequestUrl)
            sb.Append(vbTab)

            Return sb.ToString
        End Function
    End Class
End Namespace
