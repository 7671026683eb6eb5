''' <summary>
''' Runs the same call as GeneralReferenceQuery.Execute. When PrepareExecution refuses the query, it
''' stores Enumerable.Empty instead of a new list, so Result then holds no records and the return
''' value is 0.
''' </summary>
Friend Class SharedReferenceQuery
    Inherits GeneralReferenceQuery

    Public Sub New(ByVal Reference As TelreLor.WebAccess.API.Reference)
        MyBase.New(Reference)
    End Sub

    Public Overrides Function Execute() As Integer
        If Me.PrepareExecution() Then
            Me.FResult = Me.FReference.FilterWithAdditionalRequisites(Me.FExpression, Me.FSelectRequisites.Distinct(), Me.FSortRequisite, Me.FSortDirection, Me.FSkipCount, Me.FTakeCount, , Me.FFilterValue, Me.FFilterRequisites, (Me.FQueryOptions And ReferenceQueryOption.UseAdditionalRequisites) = ReferenceQueryOption.UseAdditionalRequisites)
        Else
            Me.FResult = Enumerable.Empty(Of TelreLor.WebAccess.API.ReferenceRecord)()
        End If
        Return Me.FResult.Count
    End Function

End Class
