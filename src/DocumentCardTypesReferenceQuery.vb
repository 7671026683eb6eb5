Imports SBRSE

Friend Class DocumentCardTypesReferenceQuery
    Inherits GeneralReferenceQuery

    Public Sub New(ByVal Reference As TelreLor.WebAccess.API.Reference)
        MyBase.New(Reference)
    End Sub

    ''' <summary>
    ''' Card types that the settings mark invisible each yield a [name]!="x" condition. These
    ''' are joined with &amp; and appended to any existing expression with &amp;. With no hidden
    ''' types the expression is unchanged. Without EDocTypes settings the query returns no
    ''' records.
    ''' </summary>
    Protected Overrides Function PrepareExecution() As Boolean
        Dim result As Boolean = MyBase.PrepareExecution()
        If result Then
            If Extension.AvailableObjectsSettings.EDocTypes IsNot Nothing Then
                Dim reqCount As Integer = Me.FReference.RequisitesDescriptions(SBRSE.Constants.ReferenceRequisites.REQ_CODE, API.RequisiteDescription.RequisiteSectionNumber.Header).Count
                Dim andConditions As IEnumerable(Of String) = Extension.AvailableObjectsSettings.EDocTypes.Values _
                    .Where(Function(CardType) Not CardType.IsVisible) _
                    .Select(Function(CardType) String.Format("[{0}]!=""{1}""", SBRSE.Constants.DocumentCardTypesReference.REQ_NAME, CardType.Name))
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
                result = False
            End If
            Return result
        End If
    End Function
End Class
