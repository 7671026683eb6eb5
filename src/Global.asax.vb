Imports System.Web

''' <summary>
''' The application class that the host calls: it starts and stops the web server, assigns each
''' request its session and traces the request while a tracer is there.
''' </summary>
Public Class Global_asax
    Inherits HttpApplication

    Sub Application_Start(sender As Object, e As EventArgs)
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
