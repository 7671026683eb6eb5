' Keeps document kinds that the available-objects settings mark invisible out of the query
' results. It overrides PrepareExecution, which Execute calls, and so runs after the expression
' has been set by Where or SetOptions. It first runs the base check, then adds one code-inequality
' condition for each hidden kind to FExpression.
Imports SBRSE

Friend Class DocumentKindsReferenceQuery
    Inherits GeneralReferenceQuery

    Public Sub New(ByVal Reference As TelreLor.WebAccess.API.Reference)
        MyBase.New(Reference)
    End Sub

    Protected Overrides Function PrepareExecution() As Boolean
        Dim result As Boolean = MyBase.PrepareExecution()
        If result Then
            If Extension.AvailableObjectsSettings.EDocKinds IsNot Nothing Then
                ' The count is used as the pad width for kind names. With a width of 5, the name
                ' "AB" becomes three spaces followed by "AB", so it can match a space-padded code
                ' value.
                Dim reqCount As Integer = Me.FReference.RequisitesDescriptions(SBRSE.Constants.ReferenceRequisites.REQ_CODE, API.RequisiteDescription.RequisiteSectionNumber.Header).Count
                Dim andConditions As IEnumerable(Of String) = Extension.AvailableObjectsSettings.EDocKinds.Values _
                    .Where(Function(Kind) Not Kind.IsVisible) _
                    .Select(Function(Kind) New With {Kind, .Code = Kind.Name.PadLeft(reqCount, " "c)}) _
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
                ' Without EDocKinds settings the query is vetoed, so Execute stores an empty list.
                ' When the base check fails, the function ends without a Return and yields False.
                result = False
            End If
            Return result
        End If
    End Function
End Class
