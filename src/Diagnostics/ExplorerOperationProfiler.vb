' Records explorer searches as poWebExplorerExecuteSearch operations. Each carries a search label
' in ppName and, where known, the kind of content searched in ppContentType. SearchOperation takes
' the search kind from the searchname query parameter, while the other two methods start a fixed
' search directly on the trace entry.
Imports System.Web
Imports TelreLor.WebAccess.API

Namespace Diagnostics
    Public Class ExplorerOperationProfiler
        Inherits BaseOperationProfiler(Of ExplorerOperationProfiler)

        Protected Sub New(TraceEntry As RequestTraceEntry, Request As HttpRequest)
            MyBase.New(TraceEntry, Request)
        End Sub

        Public Overrides Sub SetCommonOperationParams(Obj As BaseDataObject)
            MyBase.SetCommonOperationParams(Obj)
            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctFolder"
        End Sub

        Public Sub SearchOperation()
            SetOperation(ProfilingOperation.poWebExplorerExecuteSearch, Nothing)

            ' A search belongs to no single object, so ObjectID and ObjectType are blanked after
            ' SetOperation, replacing whatever it wrote there, such as the ctFolder set by this
            ' class's SetCommonOperationParams.
            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = ""
            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = ""

            ' A missing searchname becomes "", and like any unknown name it matches no case, so
            ' ppName and ppContentType stay empty. srchgeneral sets a name but no content type.
            Dim SearchName = (If(FRequest.QueryString("searchname"), "")).ToLower()
            Select Case SearchName
                Case "srchgeneral"
                    FTraceEntry.LastOperationParams(ProfilingOperationParam.ppName) = "GENERAL_SEARCH"
                Case "srchdoc"
                    FTraceEntry.LastOperationParams(ProfilingOperationParam.ppName) = "EDOCUMENT_SEARCH"
                    FTraceEntry.LastOperationParams(ProfilingOperationParam.ppContentType) = "ckEDocument"
                Case "srchjob"
                    FTraceEntry.LastOperationParams(ProfilingOperationParam.ppName) = "JOB_SEARCH"
                    FTraceEntry.LastOperationParams(ProfilingOperationParam.ppContentType) = "ckJob"
                Case "srchtask"
                    FTraceEntry.LastOperationParams(ProfilingOperationParam.ppName) = "TASK_SEARCH"
                    FTraceEntry.LastOperationParams(ProfilingOperationParam.ppContentType) = "ckTask"
                Case "srchfol"
                    FTraceEntry.LastOperationParams(ProfilingOperationParam.ppName) = "FOLDER_SEARCH"
                    FTraceEntry.LastOperationParams(ProfilingOperationParam.ppContentType) = "ckFolder"
            End Select
        End Sub

        ''' <summary>
        ''' This calls NewOperation directly instead of SetOperation, so only the name and content
        ''' type are filled and every other slot stays empty.
        ''' </summary>
        Public Sub SetAttachedToTaskOperation()
            FTraceEntry.NewOperation(ProfilingOperation.poWebExplorerExecuteSearch)
            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppName) = "ATTACHED_TO_TASK_SEARCH"
            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppContentType) = "ckTask"
        End Sub

        Public Sub SetPlacedInOperation()
            FTraceEntry.NewOperation(ProfilingOperation.poWebExplorerExecuteSearch)
            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppName) = "IN_FOLDER_SEARCH"
            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppContentType) = "ckFolder"
        End Sub
    End Class
End Namespace
