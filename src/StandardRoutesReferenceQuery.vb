' Limits standard-route queries in two stages. Unless the ShowAllStandartRoute option is set,
' routes that the settings mark invisible are excluded by comparing their space-padded names with
' the code requisite. Then, whenever the query is still allowed, a condition is added requiring
' the scheme-correct requisite to equal the yes value. Both stages run inside PrepareExecution,
' after the base check and after any expression set by Where or SetOptions.
Imports SBRSE

Friend Class StandardRoutesReferenceQuery
    Inherits GeneralReferenceQuery


    Public Sub New(ByVal Reference As TelreLor.WebAccess.API.Reference)
        MyBase.New(Reference)
    End Sub

    Protected Overrides Function PrepareExecution() As Boolean
        Dim result As Boolean = MyBase.PrepareExecution()
        If result Then
            ' The ShowAllStandartRoute option skips the settings stage entirely, even when
            ' StandardRoutes settings are missing, but the scheme-correct condition still applies.
            If Not FQueryOptions.HasFlag(ReferenceQueryOption.ShowAllStandartRoute) Then
                If Extension.AvailableObjectsSettings.StandardRoutes IsNot Nothing Then
                    Dim reqCount As Integer = Me.FReference.RequisitesDescriptions(SBRSE.Constants.ReferenceRequisites.REQ_CODE, API.RequisiteDescription.RequisiteSectionNumber.Header).Count
                    Dim andConditions As IEnumerable(Of String) = Extension.AvailableObjectsSettings.StandardRoutes.Values _
                        .Where(Function(Route) Not Route.IsVisible) _
                        .Select(Function(Route) New With {Route, .Code = Route.Name.PadLeft(reqCount, " "c)}) _
                        .Select(Function(e) String.Format("[{0}]!=""{1}""", SBRSE.Constants.ReferenceRequisites.REQ_CODE, e.Code))
                    If andConditions.Count > 0 Then
                        If String.IsNullOrEmpty(Me.FExpression) Then
                            Me.FExpression = "(" & String.Join("&", andConditions.ToArray()) & ")"
                        Else
                            Me.FExpression &= " & (" & String.Join("&", andConditions.ToArray()) & ")"
                        End If
                    Else
                        result = True
                    End If
                Else
                    ' Missing settings without the show-all option refuse the query, so Execute
                    ' leaves an empty result.
                    result = False
                End If
            End If
            If result Then
                If String.IsNullOrEmpty(Me.FExpression) Then
                    ' Runs after the exclusion stage, so an expression "(A)" becomes "(A)&"
                    ' followed by the scheme condition, joined with no spaces.
                    Me.FExpression = String.Format("[{0}]=""{1}""", SBRSE.Constants.StandardRoutesReference.REQ_IS_SCHEME_CORRECT, SBRSE.Constants.Miscellaneous.YES_VALUE)
                Else
                    Me.FExpression &= String.Format("&[{0}]=""{1}""", SBRSE.Constants.StandardRoutesReference.REQ_IS_SCHEME_CORRECT, SBRSE.Constants.Miscellaneous.YES_VALUE)
                End If
            End If
            Return result
        End If
    End Function

End Class
