Imports TelreLor.WebAccess.API

Namespace Diagnostics

  ''' <summary>
  ''' Generic base for per-request operation profilers; TDerived is the concrete profiler type, so
  ''' Current can return it already typed.
  ''' </summary>
  Public MustInherit Class BaseOperationProfiler(Of TDerived As BaseOperationProfiler(Of TDerived))

    Protected FTraceEntry As RequestTraceEntry
    Protected FRequest As Web.HttpRequest

#Region "Shared Methods"

    ''' <summary>
    ''' Builds a new TDerived on every access from the trace entry stored in
    ''' HttpContext.Current.Items under "TraceEntity" and the current request; NonPublic binding is
    ''' what lets it reach the protected constructor, and an active HttpContext is required.
    ''' </summary>
    Public Shared ReadOnly Property Current As TDerived
      Get
        Return Activator.CreateInstance(GetType(TDerived), _
                                        Reflection.BindingFlags.Instance Or _
                                        Reflection.BindingFlags.Public Or _
                                        Reflection.BindingFlags.NonPublic, _
                                        Nothing, _
                                        New Object() { _
                                          CType(Web.HttpContext.Current.Items("TraceEntity"), RequestTraceEntry), _
                                          Web.HttpContext.Current.Request _
                                        }, _
                                        Threading.Thread.CurrentThread.CurrentCulture)
      End Get
    End Property

#End Region

#Region "Instance Methods"

    Protected Sub New(TraceEntry As RequestTraceEntry, Request As Web.HttpRequest)
      FTraceEntry = TraceEntry
      ' With no stored entry a fresh one is used, so later calls never work on Nothing, but that
      ' entry is not put into Items.
      If FTraceEntry Is Nothing Then
        FTraceEntry = New RequestTraceEntry()
      End If
      FRequest = Request
    End Sub


    Public Overridable Function SetOperation(Operation As ProfilingOperation, Obj As BaseDataObject) As RequestTraceEntry

      ' The new operation must exist first, because the parameters below are written into
      ' LastOperationParams, which belongs to the operation just started.
      FTraceEntry.NewOperation(Operation)
      If (Operation <> ProfilingOperation.poWebWorkCreate) Then
        SetCommonOperationParams(Obj)
      End If

      Return FTraceEntry

    End Function


    Public Overridable Sub SetCommonOperationParams(Obj As BaseDataObject)
      ' document query string param (if any)
      FTraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = If(FRequest.QueryString("id"), "")
      ' object ShortType (if any)
      If Obj IsNot Nothing Then
        ' "ct" plus the type's name, so an object whose Type is ObjectType.Task is recorded as
        ' "ctTask".
        FTraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = String.Format("ct{0}", Obj.Type.ToString())
      End If
    End Sub


    Public Sub ResetOperation()
      FTraceEntry.ResetOperation()
    End Sub

#End Region

  End Class


End Namespace
