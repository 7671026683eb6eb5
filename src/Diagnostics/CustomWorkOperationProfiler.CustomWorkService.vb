' Maps custom-work web-service calls to profiling operations on a RequestTraceEntry, and lets a
' profiler record a version number with an operation. SetCustomWorkServiceOperation tests the
' lower-cased request URL against endpoint substrings in a fixed order and starts the first
' matching operation. It then fills parameters from the already parsed JSON body, mostly through
' SetCustomWorkServiceOperationParams. Parameters are written only after NewOperation, because
' that call replaces LastOperationParams with a fresh list of empty strings.
Imports System.Web
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management

Namespace Diagnostics
    Partial Public Class CustomWorkOperationProfiler

        ''' <summary>
        ''' The version is written after the base SetOperation call, so it goes into the parameter
        ''' list that call leaves on FTraceEntry; the returned entry is that same FTraceEntry.
        ''' </summary>
        Public Overridable Overloads Function SetOperation(Operation As ProfilingOperation, Obj As BaseDataObject, VersionNumber As String) As RequestTraceEntry
            MyBase.SetOperation(Operation, Obj)

            FTraceEntry.LastOperationParams(ProfilingOperationParam.problOperationParam25) = VersionNumber

            Return FTraceEntry
        End Function

        Private Shared Sub SetCustomWorkServiceOperation(TraceEntry As RequestTraceEntry, Request As HttpRequest, RequestParams As Dictionary(Of String, Object))
            ' Lower-casing makes each Contains test case-insensitive, and because matching is by
            ' substring, the first branch whose text appears anywhere in the URL wins.
            Dim url = TraceEntry.RequestUrl.ToLower
            If url.Contains("/customwork.asmx/exportversion") OrElse
               url.Contains("/customwork.asmx/getversiondata") Then

                TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskOpenVersion)
                SetCustomWorkServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/customwork.asmx/importversion") Then
                TraceEntry.NewOperation(ProfilingOperation.poOpenCustomWorkVersionSources)
                SetCustomWorkServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/customwork.asmx/validate") AndAlso RequestParams.ContainsKey("operationName") Then
                ' The name is compared lower-cased, so "Import" and "import" both mean
                ' save-version. For closeedit the method returns before NewOperation, which leaves
                ' the entry's current operation (poUnknown on a fresh entry). A validate call
                ' without operationName never reaches here and matches no later pattern.
                Select Case CType(RequestParams("operationName"), String).ToLower
                    Case "closeedit" : Return
                    Case "import"
                        TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskSaveVersion)
                        SetCustomWorkServiceOperationParams(TraceEntry, Request, RequestParams)
                    Case "editcard"
                        TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskShowCard)
                        SetCustomWorkServiceOperationParams(TraceEntry, Request, RequestParams)
                    Case "route"
                        TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskRoute)
                        SetCustomWorkServiceOperationParams(TraceEntry, Request, RequestParams)
                    Case "perform"
                        TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskMakePerform)
                        SetCustomWorkServiceOperationParams(TraceEntry, Request, RequestParams)
                    Case Else
                        TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskOperation)
                        SetCustomWorkServiceOperationParams(TraceEntry, Request, RequestParams)
                        ' The raw name is kept in its original case, e.g. operationName "Approve"
                        ' gives poWebCustTaskOperation with "Approve" in problOperationParam45.
                        TraceEntry.LastOperationParams(ProfilingOperationParam.problOperationParam45) = CType(RequestParams("operationName"), String)
                End Select

            ElseIf url.Contains("/customwork.asmx/save") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskSaveCard)
                SetCustomWorkServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf (url.Contains("/edocument.asmx/addsignature") OrElse
                    url.Contains("/document.asmx/addsignature")) Then

                TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskSignVersion)
                SetCustomWorkServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/customwork.asmx/changeversionstate") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskChangeVersionState)
                SetCustomWorkServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/factories.asmx/createpreconfiguredcustomwork") AndAlso RequestParams.ContainsKey("tagName") Then
                ' The tagName key only gates this branch and its value is not logged; no ID exists
                ' yet, so only the kind is set.
                TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskCreate)
                TraceEntry.LastOperationParams(ProfilingOperationParam.problDocKindPassport) = "ctCustomWork"

            ElseIf url.Contains("/cardform.asmx/save") AndAlso RequestParams.ContainsKey("Obj") Then
                ' The card arrives as a JSON string in the body's Obj field, and only Kind
                ' "custom" in any case is treated as a custom work; other kinds leave the entry
                ' untouched.
                Dim Obj = Utils.FromJSON(Of Dictionary(Of String, Object))(CType(RequestParams("Obj"), String))
                If Obj("Kind") IsNot Nothing AndAlso CType(Obj("Kind"), String).ToLower = "custom" Then
                    TraceEntry.NewOperation(ProfilingOperation.poWebCustTaskSaveCard)
                    TraceEntry.LastOperationParams(ProfilingOperationParam.problDocKindPassport) = "ctCustomWork"
                    TraceEntry.LastOperationParams(ProfilingOperationParam.problDocOID) = CType(Obj("ID"), String)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The kind is always ctCustomWork, while the ID and version are set only when the body has
        ''' CustomWorkID or VersionNumber; an absent key leaves its slot as the empty string
        ''' NewOperation put there.
        ''' </summary>
        Private Shared Sub SetCustomWorkServiceOperationParams(TraceEntry As RequestTraceEntry, Request As HttpRequest, RequestParams As Dictionary(Of String, Object))
            TraceEntry.LastOperationParams(ProfilingOperationParam.problDocKindPassport) = "ctCustomWork"
            If RequestParams.ContainsKey("CustomWorkID") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.problDocOID) = CType(RequestParams("CustomWorkID"), String)
            End If
            If RequestParams.ContainsKey("VersionNumber") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.problOperationParam25) = CType(RequestParams("VersionNumber"), String)
            End If
        End Sub
    End Class
End Namespace
