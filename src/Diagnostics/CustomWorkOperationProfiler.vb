Imports TelreLor.WebAccess.API

Namespace Diagnostics

  Partial Public Class CustomWorkOperationProfiler : Inherits BaseOperationProfiler(Of CustomWorkOperationProfiler)


    ''' <summary>
    ''' Protected so instances come from the inherited Current property, which calls this
    ''' constructor through reflection.
    ''' </summary>
    Protected Sub New(TraceEntry As RequestTraceEntry, Request As Web.HttpRequest)
      MyBase.New(TraceEntry, Request)
    End Sub


    Public Overrides Sub SetCommonOperationParams(Obj As BaseDataObject)
      ' The base records the "id" query value and a "ct" type; the type is then overwritten below
      ' with one of only two values, so any object that is not a Job becomes "ctTask".
      MyBase.SetCommonOperationParams(Obj)
      If Obj IsNot Nothing Then
        FTraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = If(Obj.Type = ObjectType.Job, "ctJob", "ctTask")
        ' StandardRoute (if any)
        If Obj.Type = ObjectType.Task AndAlso _
           CType(Obj, Task).IsStandardRouted AndAlso _
           CType(Obj, Task).StandardRoute IsNot Nothing Then
          FTraceEntry.LastOperationParams(ProfilingOperationParam.ppRouteCode) = CType(Obj, Task).StandardRoute.Code
          FTraceEntry.LastOperationParams(ProfilingOperationParam.ppRouteName) = CType(Obj, Task).StandardRoute.Name
          FTraceEntry.LastOperationParams(ProfilingOperationParam.ppRouteType) = If(CType(Obj, Task).StandardRoute.RouteType = CustomWork.WorkRouteType.Hard, "wrtHard", "wrtSoft")
        End If
        ' Jobs get the same route details only when their Kind is Regular as well.
        If Obj.Type = ObjectType.Job AndAlso _
           CType(Obj, Job).Kind = Job.JobKind.Regular AndAlso _
           CType(Obj, Job).IsStandardRouted AndAlso _
           CType(Obj, Job).StandardRoute IsNot Nothing Then
          FTraceEntry.LastOperationParams(ProfilingOperationParam.ppRouteCode) = CType(Obj, Job).StandardRoute.Code
          FTraceEntry.LastOperationParams(ProfilingOperationParam.ppRouteName) = CType(Obj, Job).StandardRoute.Name
          FTraceEntry.LastOperationParams(ProfilingOperationParam.ppRouteType) = If(CType(Obj, Job).StandardRoute.RouteType = CustomWork.WorkRouteType.Hard, "wrtHard", "wrtSoft")
        End If
      Else
        ' Without an object the type is taken from the URL: "/Job.aspx?id=5" is lowercased,
        ' contains "/job.aspx" and gives "ctJob"; any other URL gives "ctTask".
        FTraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = If(FRequest.RawUrl.ToLower().Contains("/job.aspx"), "ctJob", "ctTask")
      End If
    End Sub


    ''' <summary>
    ''' Classifies a web service call by lowercased URL substrings and takes the first branch that
    ''' matches; URLs that match none are passed on to SetCustomWorkServiceOperation.
    ''' </summary>
    Public Shared Sub SetWebServiceOperation(TraceEntry As RequestTraceEntry, Request As Web.HttpRequest, RequestParams As Dictionary(Of String, Object))
      Dim RequestUrl As String = TraceEntry.RequestUrl.ToLower()
      If RequestUrl.Contains("/task.asmx/addsignature") OrElse _
         RequestUrl.Contains("/job.asmx/addsignature") Then
        TraceEntry.NewOperation(ProfilingOperation.poWebWorkSign)
        SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)
      ElseIf RequestUrl.Contains("/job.asmx/createsubtask") OrElse _
          RequestUrl.Contains("/task.asmx/createsubtask") OrElse _
          RequestUrl.Contains("/factories.asmx/createpreconfiguredtask") OrElse _
          RequestUrl.Contains("/task.asmx/createtaskwithattachments") Then
        ' Create calls record only the "ctTask" type and no ID, just as SetOperation skips the
        ' common parameters for this operation.
        TraceEntry.NewOperation(ProfilingOperation.poWebWorkCreate)
        ' object ShortType (if any) - task
        TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctTask"
      ElseIf RequestUrl.Contains("/task.asmx/getworktreehtml") OrElse _
             RequestUrl.Contains("/job.asmx/getworktreehtml") Then
        TraceEntry.NewOperation(ProfilingOperation.poWebTaskTreeBuild)
        SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)
      Else
        SetCustomWorkServiceOperation(TraceEntry, Request, RequestParams)
      End If
    End Sub


    Private Shared Sub SetCommonWebServiceOperationParams(TraceEntry As RequestTraceEntry, Request As Web.HttpRequest, RequestParams As Dictionary(Of String, Object))
      ' object ShortType (if any) - task
      Dim IsTask As Boolean = TraceEntry.RequestUrl.ToLower().Contains("/task.asmx/")
      TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = If(IsTask, "ctTask", "ctJob")
      ' TaskID request param
      Dim TaskIDParamName As String = If(IsTask, "TaskID", "JobID")
      ' The ID is recorded only when the call's parameters contain the key; otherwise ppObjectID
      ' is left unset.
      If RequestParams.ContainsKey(TaskIDParamName) Then
        TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = CType(RequestParams(TaskIDParamName), String)
      End If
    End Sub

  End Class

End Namespace
