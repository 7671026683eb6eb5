' Chooses which profiler classifies a request, and is run from RequestTraceEntry.ToString when an
' entry lasting over 10 ms is formatted. Parse sends .asmx/ calls to ParseWebServiceRequest and
' .ashx calls to the document handler check; any other URL leaves the entry's operation unchanged.
' ParseWebServiceRequest reads the JSON body once and hands the same dictionary to each profiler
' for the service named in the URL.
Imports System.IO
Imports System.Web
Imports System.Security.AccessControl
Imports Newtonsoft.Json
Imports System.Diagnostics.CodeAnalysis
Imports TelreLor.WebAccess.Management

Namespace Diagnostics
    Friend Class RequestParser

        Public Shared Sub Parse(TraceEntry As RequestTraceEntry, Request As HttpRequest)
            Dim url = TraceEntry.RequestUrl.ToLower
            If url.IndexOf(".asmx/") <> -1 Then
                ParseWebServiceRequest(TraceEntry, Request)
            ElseIf url.IndexOf(".ashx") <> -1 Then
                ParseHandlerRequest(TraceEntry, Request)
            End If
        End Sub

        Private Shared Sub ParseWebServiceRequest(TraceEntry As RequestTraceEntry, Request As HttpRequest)
            Dim url = TraceEntry.RequestUrl.ToLower
            Dim RequestParams As Dictionary(Of String, Object) = Nothing
            ' The body is read from position 0 and the old position is restored in Finally, so
            ' later readers of the stream find it where it was. Any read or parse failure is
            ' swallowed and, like a null result, ends in an empty dictionary, so every ContainsKey
            ' check simply fails.
            Dim Pos = Request.InputStream.Position
            Try
                Request.InputStream.Position = 0
                Dim reader = New StreamReader(Request.InputStream)
                Dim ReqStr = reader.ReadToEnd
                RequestParams = Utils.FromJSON(Of Dictionary(Of String, Object))(ReqStr)
            Catch ex As Exception
            Finally
                Request.InputStream.Position = Pos
            End Try
            If RequestParams Is Nothing Then RequestParams = New Dictionary(Of String, Object)

            If url.Contains("/job.asmx") OrElse
               url.Contains("/task.asmx") OrElse
               url.Contains("/customwork.asmx") Then
                CustomWorkOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/document.asmx") OrElse
                url.Contains("/edocument.asmx") Then
                DocumentOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/factories.asmx") Then
                ' Factory calls can create any object kind, so all four profilers run in turn.
                ' Each match calls NewOperation, which replaces both the operation and its
                ' parameters, so the last profiler to match decides.
                CustomWorkOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)
                DocumentOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)
                FolderOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)
                ReferenceOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/cardform.asmx") Then
                DocumentOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)
                ReferenceOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/reference.asmx") Then
                ReferenceOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/folder.asmx") Then
                FolderOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/session.asmx") Then
                FolderOperationProfiler.SetWebServiceOperation(TraceEntry, Request, RequestParams)
            End If
        End Sub

        Private Shared Sub ParseHandlerRequest(TraceEntry As RequestTraceEntry, Request As HttpRequest)
            DocumentOperationProfiler.SetHandlersOperation(TraceEntry, Request)
        End Sub
    End Class
End Namespace
