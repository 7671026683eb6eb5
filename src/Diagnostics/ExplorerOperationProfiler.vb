Imports System.Web
Imports TelreLor.WebAccess.API

Namespace Diagnostics
    Public Class ExplorerOperationProfiler
        Inherits BaseOperationProfiler(Of ExplorerOperationProfiler)

        Protected Sub New(TraceEntry As RequestTraceEntry, Request As HttpRequest)
            MyBase.New(TraceEntry, Request)
        End Sub

        ''' <summary>
        ''' ctFolder is written after the base call, so it replaces any kind the base call writes at
        ''' index 1.
        ''' </summary>
        Public Overrides Sub SetCommonOperationParams(Obj As BaseDataObject)
            MyBase.SetCommonOperationParams(Obj)
            FTraceEntry.LastOperationParams(1) = "ctFolder"
        End Sub

        Public Sub SearchOperation()
            SetOperation(ProfilingOperation.poWebExplorerExecuteSearch, Nothing)

            ' A search is not about one object. The ID and kind slots that SetOperation filled are
            ' therefore cleared.
            FTraceEntry.LastOperationParams(0) = ""
            FTraceEntry.LastOperationParams(1) = ""

            Dim SearchName = (If(FRequest.QueryString("searchname"), "")).ToLower()
            ' An unknown or missing searchname leaves slots 2 and 3 empty, but the search
            ' operation is still recorded.
            Select Case SearchName
                Case "srchgeneral"
                    FTraceEntry.LastOperationParams(2) = "GENERAL_SEARCH"
                Case "srchdoc"
                    FTraceEntry.LastOperationParams(2) = "EDOCUMENT_SEARCH"
                    FTraceEntry.LastOperationParams(3) = "ckEDocument"
                Case "srchjob"
                    FTraceEntry.LastOperationParams(2) = "JOB_SEARCH"
                    FTraceEntry.LastOperationParams(3) = "ckJob"
                Case "srchtask"
                    FTraceEntry.LastOperationParams(2) = "TASK_SEARCH"
                    FTraceEntry.LastOperationParams(3) = "ckTask"
                Case "srchfol"
                    FTraceEntry.LastOperationParams(2) = "FOLDER_SEARCH"
                    FTraceEntry.LastOperationParams(3) = "ckFolder"
            End Select
        End Sub

        Public Sub SetAttachedToTaskOperation()
            ' NewOperation is called directly, so unlike SearchOperation no common object
            ' parameters are set.
            FTraceEntry.NewOperation(ProfilingOperation.poWebExplorerExecuteSearch)
            FTraceEntry.LastOperationParams(2) = "ATTACHED_TO_TASK_SEARCH"
            FTraceEntry.LastOperationParams(3) = "ckTask"
        End Sub

        Public Sub SetPlacedInOperation()
            FTraceEntry.NewOperation(ProfilingOperation.poWebExplorerExecuteSearch)
            FTraceEntry.LastOperationParams(2) = "IN_FOLDER_SEARCH"
            FTraceEntry.LastOperationParams(3) = "ckFolder"
        End Sub
    End Class
End Namespace
