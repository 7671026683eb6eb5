Imports System.Web

''' <summary>
''' The application class that the host calls: it starts and stops the web server, assigns each
''' request its session and traces the request while a tracer is there.
''' </summary>
Public Class Global_asax
    Inherits HttpApplication

    Sub Application_Start(sender As Object, e As EventArgs)
        AddHandler SessionHelper.OnSessionEnd, AddressOf SessionHelper_OnSessionEnd
        Try
            WebServer.Start(Server)
        Catch ex As Exception
            Log.LogException(ex)
            Throw
        End Try
    End Sub

    Sub Application_End(sender As Object, e As EventArgs)
        SessionHelper.EndAllSessions()
        WebServer.Stop()
    End Sub

    ''' <summary>
    ''' An ended session (idle sweep, sign-out, application end) signs its user out and loses its
    ''' values. The timer gives no HttpContext, so only the SessionID is used.
    ''' </summary>
    Shared Sub SessionHelper_OnSessionEnd(HttpContext As HttpContext, SessionID As String)
        Dim SessionContext = WebSession.Context(SessionID)
        If SessionContext IsNot Nothing Then SessionContext.Logout()
        API.Application.SessionStorage.Clear(SessionID)
    End Sub

    Sub Application_BeginRequest(sender As Object, e As EventArgs)
        SessionHelper.AssignSessionId()
        If WebServer.RequestTracer IsNot Nothing Then
            Context.Items("TraceEntity") = WebServer.RequestTracer.BeginRequest(Request.RawUrl, Request.HttpMethod)
        End If
    End Sub

    Sub Application_EndRequest(sender As Object, e As EventArgs)
        Dim Entry = TryCast(Context.Items("TraceEntity"), Diagnostics.RequestTraceEntry)
        If Entry IsNot Nothing Then WebServer.RequestTracer.EndRequest(Entry)
    End Sub

End Class
