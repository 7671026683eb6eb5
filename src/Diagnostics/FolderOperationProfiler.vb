Imports System.Web
Imports TelreLor.WebAccess.API

Namespace Diagnostics
    ''' <summary>
    ''' Turns folder calls, and session link calls aimed at folders, into folder profiling
    ''' operations.
    ''' </summary>
    Public Class FolderOperationProfiler
        Inherits BaseOperationProfiler(Of FolderOperationProfiler)

        ''' <summary>
        ''' Protected, so it can be called only from this class or derived classes; it just hands
        ''' the trace entry and request to the base constructor.
        ''' </summary>
        Protected Sub New(TraceEntry As RequestTraceEntry, Request As HttpRequest)
            MyBase.New(TraceEntry, Request)
        End Sub

        ''' <summary>
        ''' Runs the base class's common setup first, then sets the object type to "ctFolder" even
        ''' when Obj is Nothing; the folder type is added only for a non-null Obj, and a non-null
        ''' Obj that is not a Folder makes the CType cast throw InvalidCastException.
        ''' </summary>
        Public Overrides Sub SetCommonOperationParams(Obj As BaseDataObject)
            MyBase.SetCommonOperationParams(Obj)
            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctFolder"
            If Obj IsNot Nothing Then
                ' The folder type enum name gets an "ft" prefix; a value named X is logged as
                ' "ftX".
                FTraceEntry.LastOperationParams(ProfilingOperationParam.ppFolderType) = String.Format("ft{0}", CType(Obj, Folder).FolderType.ToString())
            End If
        End Sub

        ''' <summary>
        ''' Checks the request URL against known folder and session endpoints by substring, in
        ''' order, so the first matching branch wins; a URL that matches none starts no operation
        ''' and writes no parameters. Each branch calls NewOperation before writing
        ''' LastOperationParams.
        ''' </summary>
        Public Shared Sub SetWebServiceOperation(TraceEntry As RequestTraceEntry, Request As HttpRequest, RequestParams As Dictionary(Of String, Object))
            ' Lowercasing makes the match case-insensitive, e.g. "/Folder.asmx/SaveFolder" matches
            ' "/folder.asmx/savefolder".
            Dim url = TraceEntry.RequestUrl.ToLower
            If url.Contains("/folder.asmx/savefolder") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebFolderSave)
                SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/factories.asmx/createpreconfiguredfolder") Then
                ' Creating a preconfigured folder records only the object type; no folder ID is
                ' read from the parameters.
                TraceEntry.NewOperation(ProfilingOperation.poWebFolderCreate)
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctFolder"

            ElseIf url.Contains("/folder.asmx/contentaslinks") OrElse
               url.Contains("/folder.asmx/contentashrefs") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebFolderGetContent)
                SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/folder.asmx/addlinks") OrElse
               url.Contains("/folder.asmx/removelinks") Then
                ' Adding and removing links share one operation kind, as do the session paste and
                ' delete branches below.
                TraceEntry.NewOperation(ProfilingOperation.poWebFolderModifyContent)
                SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/session.asmx/pastelinks") AndAlso RequestParams.ContainsKey("DestType") AndAlso
               (CStr(If(RequestParams("DestType"), "")).ToLower = "folder") Then
                ' Reached only when DestType equals "folder" ignoring case; a Nothing DestType is
                ' read as "" and so does not match.
                TraceEntry.NewOperation(ProfilingOperation.poWebFolderModifyContent)
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctFolder"
                If RequestParams.ContainsKey("DestID") Then
                    ' A Nothing DestID is logged as "" rather than left unset.
                    TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = If(RequestParams("DestID"), "")
                End If

            ElseIf url.Contains("/session.asmx/deletelinks") AndAlso RequestParams.ContainsKey("SourceType") AndAlso
               (CStr(If(RequestParams("SourceType"), "")).ToLower = "folder") Then
                ' Same pattern as the paste branch, but here the folder is the source, taken from
                ' SourceType and SourceID.
                TraceEntry.NewOperation(ProfilingOperation.poWebFolderModifyContent)
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctFolder"
                If RequestParams.ContainsKey("SourceID") Then
                    TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = If(RequestParams("SourceID"), "")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Used by the save, get-content and add/remove-links branches.
        ''' </summary>
        Private Shared Sub SetCommonWebServiceOperationParams(TraceEntry As RequestTraceEntry, Request As HttpRequest, RequestParams As Dictionary(Of String, Object))
            ' Only FolderID is read. Without it, the ID slot stays "".
            TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctFolder"
            If RequestParams.ContainsKey("FolderID") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = CType(RequestParams("FolderID"), String)
            End If
        End Sub
    End Class
End Namespace
