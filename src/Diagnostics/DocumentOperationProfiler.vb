' Classifies document web-service calls and .ashx handler calls as document profiling operations
' on a RequestTraceEntry, and fills document parameters for operations started through a profiler
' instance. SetWebServiceOperation tests the lower-cased URL against endpoint substrings in order
' and starts the first match. SetCommonWebServiceOperationParams then copies the ID and version
' from the parsed JSON body. SetHandlersOperation does the same from the query string and form
' fields. Each branch that starts an operation writes ppObjectType after NewOperation, since that
' call replaces the parameter list with empty strings.
Imports System.Web
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management

Namespace Diagnostics
    ''' <summary>
    ''' Turns document web-service and handler calls into document profiling operations. Parameters
    ''' written: the object kind, the ID, the version, and the card type and kind codes.
    ''' </summary>
    Public Class DocumentOperationProfiler
        Inherits BaseOperationProfiler(Of DocumentOperationProfiler)

        Protected Sub New(TraceEntry As RequestTraceEntry, Request As HttpRequest)
            MyBase.New(TraceEntry, Request)
        End Sub

        ''' <summary>
        ''' The base step runs first, then ppObjectType is overwritten with ctEDocument. Obj must be
        ''' Nothing or an EDocument, because CType throws for any other type. A missing Kind or
        ''' CardType leaves its slot as it was.
        ''' </summary>
        Public Overrides Sub SetCommonOperationParams(Obj As BaseDataObject)
            MyBase.SetCommonOperationParams(Obj)
            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctEDocument"
            If Obj IsNot Nothing Then
                With CType(Obj, EDocument)
                    If .Kind IsNot Nothing Then FTraceEntry.LastOperationParams(ProfilingOperationParam.ppEDocKind) = .Kind.Code
                    If .CardType IsNot Nothing Then FTraceEntry.LastOperationParams(ProfilingOperationParam.ppCardType) = .CardType.Code
                End With
            End If
        End Sub

        ''' <summary>
        ''' The version goes to ppEDocVersionNumber after the base call, so it lands in the list
        ''' that call leaves current.
        ''' </summary>
        Public Overridable Overloads Function SetOperation(Operation As ProfilingOperation, Obj As BaseDataObject, VersionNumber As String) As RequestTraceEntry
            MyBase.SetOperation(Operation, Obj)

            FTraceEntry.LastOperationParams(ProfilingOperationParam.ppEDocVersionNumber) = VersionNumber

            Return FTraceEntry
        End Function

        Public Shared Sub SetWebServiceOperation(TraceEntry As RequestTraceEntry, Request As HttpRequest, RequestParams As Dictionary(Of String, Object))
            ' Branch order matters because matching is by substring: getversiondataex already
            ' contains getversiondata, so both reach the first branch. Any method name that begins
            ' with save reaches the save-card branch unless an earlier pattern matched.
            Dim url = TraceEntry.RequestUrl.ToLower
            If url.Contains("/document.asmx/exportversion") OrElse
               url.Contains("/edocument.asmx/getversiondata") OrElse
               url.Contains("/edocument.asmx/getversiondataex") Then

                TraceEntry.NewOperation(ProfilingOperation.poWebEDocumentOpenVersion)
                SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/document.asmx/importversion") OrElse
               url.Contains("/edocument.asmx/importversion") Then

                TraceEntry.NewOperation(ProfilingOperation.poWebEDocumentSaveVersion)
                SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/document.asmx/changeversionstate") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebEDocumentChangeVersionState)
                SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/document.asmx/addsignature") OrElse
               url.Contains("/edocument.asmx/addsignature") Then

                TraceEntry.NewOperation(ProfilingOperation.poWebEDocumentSignVersion)
                SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/edocument.asmx/getrights") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebEDocumentShowAccessRightsDialog)
                SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/document.asmx/save") OrElse
               url.Contains("/edocument.asmx/save") Then

                TraceEntry.NewOperation(ProfilingOperation.poWebEDocumentSaveCard)
                SetCommonWebServiceOperationParams(TraceEntry, Request, RequestParams)

            ElseIf url.Contains("/factories.asmx/createpreconfigurededocumentfromtemplate") Then
                ' A document created from a template has no ID yet, so only the object type is
                ' recorded.
                TraceEntry.NewOperation(ProfilingOperation.poWebEDocumentCreate)
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctEDocument"

            ElseIf url.Contains("/cardform.asmx/save") AndAlso RequestParams.ContainsKey("Obj") Then
                ' The card is a JSON string in the body's Obj field, and only Kind "edoc" in any
                ' case counts as a document. The ContainsKey checks let a card without Kind or ID
                ' pass without a lookup.
                Dim Obj = Utils.FromJSON(Of Dictionary(Of String, Object))(CType(RequestParams("Obj"), String))
                If Obj.ContainsKey("Kind") AndAlso Obj("Kind") IsNot Nothing AndAlso CType(Obj("Kind"), String).ToLower = "edoc" Then
                    TraceEntry.NewOperation(ProfilingOperation.poWebEDocumentSaveCard)
                    TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctEDocument"
                    If Obj.ContainsKey("ID") Then TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = CType(Obj("ID"), String)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The ID comes from the first key present among DocumentID, EDocID and ID, in that order;
        ''' e.g. a body with both EDocID and ID logs the EDocID value. With none of them, the slot
        ''' stays empty.
        ''' </summary>
        Private Shared Sub SetCommonWebServiceOperationParams(TraceEntry As RequestTraceEntry, Request As HttpRequest, RequestParams As Dictionary(Of String, Object))
            TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctEDocument"
            If RequestParams.ContainsKey("DocumentID") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = CType(RequestParams("DocumentID"), String)
            ElseIf RequestParams.ContainsKey("EDocID") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = CType(RequestParams("EDocID"), String)
            ElseIf RequestParams.ContainsKey("ID") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = CType(RequestParams("ID"), String)
            End If
            If RequestParams.ContainsKey("VersionNumber") Then
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppEDocVersionNumber) = CType(RequestParams("VersionNumber"), String)
            End If
        End Sub

        ''' <summary>
        ''' Handler calls are told apart by the c query value, and a missing c becomes "", which
        ''' matches neither branch. For dyn_import the ID and version come from the import_edocid
        ''' and export_version_number form fields. An absent field is stored as Nothing, which
        ''' String.Join writes as an empty field.
        ''' </summary>
        Public Shared Sub SetHandlersOperation(TraceEntry As RequestTraceEntry, Request As HttpRequest)
            Dim url = TraceEntry.RequestUrl.ToLower
            If url.Contains("/dyncontrol.ashx") AndAlso (If(Request.QueryString("c"), "").ToLower = "dyn_import") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebEDocumentSaveVersion)
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctEDocument"
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectID) = Request.Form("import_edocid")
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppEDocVersionNumber) = Request.Form("export_version_number")

            ElseIf url.Contains("/dyncontrol.ashx") AndAlso (If(Request.QueryString("c"), "").ToLower = "dyn_new_document") Then
                TraceEntry.NewOperation(ProfilingOperation.poWebEDocumentCreate)
                TraceEntry.LastOperationParams(ProfilingOperationParam.ppObjectType) = "ctEDocument"
            End If
        End Sub
    End Class
End Namespace
