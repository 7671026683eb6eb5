' Decides, per report, where its askable parameters come from and fetches them on demand. Each
' Report element becomes a ReportSettings whose constructor maps the getparams attribute to a
' ReportParamsSource. GetReportParams then parses the stored node, asks for a named dialog's
' parameters, or returns Nothing. On construction, ReportsSettings registers its own lookup by
' report name with ReportFactory.
Imports TelreLor.WebAccess.API

Namespace Settings
#Region "ReportSettings"
    Public Class ReportSettings
        Inherits SettingsItem
        Public Enum ReportParamsSource
            WebModule
            Report
            Dialog
        End Enum
        'Param getparams in case:
        '1. in web-module;
        '2. in report;
        '3. in dialog.
        Private FDialogName As String
        Private FReportParamsSource As ReportParamsSource
        Private FNode As XElement

        Public ReadOnly Property DialogName As String
            Get
                Return FDialogName
            End Get
        End Property

        Friend Sub New(ByVal Node As XElement)
            MyBase.New(Node)
            Dim GetParams As String

            FNode = Node
            If String.IsNullOrEmpty(Node.@getparams) Then
                FReportParamsSource = ReportParamsSource.WebModule
            Else
                ' Matching ignores case: "True" and "FromReport" select Report, "fromdialog"
                ' selects Dialog, and any other non-empty value falls back to WebModule.
                GetParams = Node.@getparams.ToLower
                If GetParams = "true" OrElse GetParams = "fromreport" Then
                    FReportParamsSource = ReportParamsSource.Report
                ElseIf GetParams = "fromdialog" Then
                    FReportParamsSource = ReportParamsSource.Dialog
                    ' dialogname is read only for the dialog source; for the other sources
                    ' DialogName stays Nothing.
                    FDialogName = Node.@dialogname
                Else
                    FReportParamsSource = ReportParamsSource.WebModule
                End If
            End If
        End Sub

        Friend Function GetReportParams(ByVal Context As Context) As List(Of ReportAskableParam)
            Select Case Me.FReportParamsSource
                Case ReportParamsSource.WebModule
                    ' The element kept in FNode is parsed again on each call.
                    Return Context.Reports.ParseReportParams(FNode)
                Case ReportParamsSource.Dialog
                    Return Context.Reports.GetParamsFromDialog(Me.DialogName)
                Case ReportParamsSource.Report
                    Return Nothing
                Case Else
                    Return Nothing
            End Select
        End Function
    End Class
#End Region

#Region "ReportsSettings"
    Public Class ReportsSettings
        Inherits SettingsCollection(Of ReportSettings)

        Friend Sub New(ByVal BaseSettings As ReportsSettings, ByVal Node As XElement)
            MyBase.New(BaseSettings, Node, "Report", Nothing)
            ' The hook is a single member reached through the type name, so the most recently
            ' constructed collection is the one ReportFactory calls.
            ReportFactory.GetReportParams = AddressOf GetReportParams
        End Sub

        Protected Overrides Function CreateItem(ByVal BaseItem As ReportSettings, ByVal Node As XElement) As ReportSettings
            Return New ReportSettings(Node)
        End Function

        Public Function GetReportParams(ByVal Context As Context, _
                                        ByVal ReportName As String) As List(Of ReportAskableParam)
            ' An unknown report name yields an empty list, while the Report source yields Nothing,
            ' so callers get two different results for no parameters.
            If Not Contains(ReportName) Then
                Return Enumerable.Empty(Of ReportAskableParam)().ToList
            End If
            Return Me(ReportName).GetReportParams(Context)
        End Function
    End Class
#End Region
End Namespace
