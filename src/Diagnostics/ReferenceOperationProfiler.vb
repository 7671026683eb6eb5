' Classifies reference web-service calls and card-form saves as reference profiling operations. It
' records the object type ctReference, the reference code in ppReferenceType and the record ID in
' ppObjectID. SetWebServiceOperation matches the lower-cased URL against endpoint substrings and
' starts a create, open, delete or save operation, then ParseCommonWebServiceParams fills
' parameters from the parsed JSON body. SetCommonOperationParams fills the same slots for
' operations started through a profiler instance.
Imports System.Web
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management

Namespace Diagnostics
    Public Class ReferenceOperationProfiler
        Inherits BaseOperationProfiler(Of ReferenceOperationProfiler)

        Protected Sub New(TraceEntry As RequestTraceEntry, Request As HttpRequest)
            MyBase.New(TraceEntry, Request)
        End Sub

        ''' <summary>
        ''' With a record, the type is its parent reference's Name, so Obj must be a ReferenceRecord
        ''' that has a ParentReference. With Nothing, the type falls back to the compcode URL
        ''' parameter, with "" given as the default.
        ''' </summary>
        Public Overrides Sub SetCommonOperationParams(Obj As BaseDataObject)
            MyBase.SetCommonOperationParams(Obj)
            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctReference"
            If Obj IsNot Nothing Then
                FTraceEntry.LastOperationParams(ProfilingOperationParam.ppReferenceType) = CType(Obj, ReferenceRecord).ParentReference.Name
            Else
                FTraceEntry.LastOperationParams(ProfilingOperationParam.ppReferenceType) = Utils.GetParamInURL(Utils.GuessEncoding(FRequest), "compcode", "")
            End If
        End Sub

        Public Shared Sub SetWebServiceOperation(TraceEntry As RequestTraceEntry, Request As HttpRequest, RequestParams As Dictionary(Of String, Object))
            Dim url = TraceEntry.RequestUrl.ToLower
            ' Patterns overlap by substring: the newrecordwithenvironment forms contain newrecord,
            ' and the placement and table forms contain getrecords, so the shorter pattern alone
            ' decides those calls.
            If url.Contains("/reference.asmx/newrecord") OrElse
               url.Contains("/reference.asmx/newrecordwithenvironment") OrElse
               url.Contains("/reference.asmx/newrecordwithenvironmentandparams") OrElse
               url.Contains("/reference.asmx/copyrecord") OrElse
               url.Contains("/factories.asmx/createpreconfiguredrecord") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebReferenceCreate)
                ParseCommonWebServiceParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/reference.asmx/getrecords") OrElse
               url.Contains("/reference.asmx/getrecordswithplacement") OrElse
               url.Contains("/reference.asmx/getrecordstable") OrElse
               url.Contains("/reference.asmx/getrecordstablewithplacement") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebReferenceOpen)
                ParseCommonWebServiceParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/reference.asmx/openrecord") Then
                ' Opening one record is logged under the same operation as listing records.
                TraceEntry.NewOperation(ProfilingOperation.poWebReferenceOpen)
                ParseCommonWebServiceParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/reference.asmx/deleterecord") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebReferenceDelete)
                ParseCommonWebServiceParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/reference.asmx/saverecord") OrElse
               url.Contains("/reference.asmx/setrequisitevalue") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebReferenceSave)
                ParseCommonWebServiceParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/cardform.asmx/save") AndAlso RequestParams.ContainsKey("Obj") Then
                ' Only a card whose Kind is "ref" in any case counts, and its ID and CompCode come
                ' from the card JSON, not from the outer body.
                Dim Obj = Utils.FromJSON(Of Dictionary(Of String, Object))(CType(RequestParams("Obj"), String))
                If Obj.ContainsKey("Kind") AndAlso CType(Obj("Kind"), String).ToLower = "ref" Then
                    TraceEntry.NewOperation(ProfilingOperation.poWebReferenceSave)
                    TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctReference"
                    If Obj.ContainsKey("ID") Then TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = CType(Obj("ID"), String)
                    If Obj.ContainsKey("CompCode") Then TraceEntry.LastOperationParams(ProfilingOperationParam.ppReferenceType) = CType(Obj("CompCode"), String)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Each value takes the first key present from a pair, ReferenceCode before RefCode and
        ''' RecordID before RecID. E.g. a body with RefCode "X" and RecID "7" logs X and 7, and with
        ''' neither pair present the slots stay empty.
        ''' </summary>
        Private Shared Sub ParseCommonWebServiceParams(TraceEntry As RequestTraceEntry, Request As HttpRequest, RequestParams As Dictionary(Of String, Object))
            TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctReference"
            If RequestParams.ContainsKey("ReferenceCode") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppReferenceType) = CType(RequestParams("ReferenceCode"), String)
            ElseIf RequestParams.ContainsKey("RefCode") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppReferenceType) = CType(RequestParams("RefCode"), String)
            End If
            If RequestParams.ContainsKey("RecordID") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = CType(RequestParams("RecordID"), String)
            ElseIf RequestParams.ContainsKey("RecID") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = CType(RequestParams("RecID"), String)
            End If
        End Sub
    End Class

End Namespace
