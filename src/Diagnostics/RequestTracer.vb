' Writes one timing line per traced web request into a diagnostic log while tracing is enabled.
' BeginRequest creates a RequestTraceEntry stamped with the start time, the server's machine name,
' the URL and the HTTP method. EndRequest formats that entry and logs the text. The tracer creates
' its DiagnosticLog and disposes it.
Imports System.Net
Imports TelreLor.WebAccess.API

Namespace Diagnostics

    Public Class RequestTracer
        Implements IDisposable

        Private Const LOG_FILE_NAME As String = "{0}.webaccess.{1}"
        Private Const LOG_FILE_MAX_LINES As Integer = 4000

        Private FLog As DiagnosticLog
        Private FIsEnabled As Boolean

        Public ReadOnly Property Log As DiagnosticLog
            Get
                Return FLog
            End Get
        End Property

        Public Property IsEnabled As Boolean
            Get
                Return FIsEnabled
            End Get
            Set(value As Boolean)
                FIsEnabled = value
            End Set
        End Property

        Public Function BeginRequest(RequestUrl As String, RequestHttpMethod As String) As RequestTraceEntry
            ' While tracing is disabled this returns Nothing, so callers must check the result
            ' before using it.
            If Not FIsEnabled Then Return Nothing

            Return New RequestTraceEntry With {
                .StartTime = DateTime.Now,
                .Host = System.Web.HttpContext.Current.Server.MachineName,
                .RequestUrl = RequestUrl,
                .RequestHttpMethod = RequestHttpMethod
            }
        End Function

        Public Sub EndRequest(Entry As RequestTraceEntry)
            If Not FIsEnabled Then Return

            ' ToString returns "" for requests of 10 ms or less, and those produce no log line.
            Dim s = Entry.ToString
            If Not String.IsNullOrEmpty(s) Then
                Me.Log.LogString(s)
            End If
        End Sub

        Public Sub New(LogFolderPath As String)
            ' The name combines the DNS host name and the construction time as yyyyMMdd_HHmmss, so
            ' each tracer built at a different second gets its own file name. The .prf extension
            ' and the 4000-line limit are passed on to DiagnosticLog.
            Dim LogName = String.Format(LOG_FILE_NAME, Dns.GetHostName, DateTime.Now.ToString("yyyyMMdd_HHmmss"))
            FLog = New DiagnosticLog(IO.Path.Combine(LogFolderPath, LogName), ".prf", LOG_FILE_MAX_LINES)
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The flag makes repeated Dispose calls dispose FLog only once.
            If Not Me.disposedValue Then
                If disposing Then
                    FLog.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region
    End Class
End Namespace
