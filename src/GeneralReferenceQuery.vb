' Builds a reference query step by step. Filter, OrderBy, Select, SetOptions, Skip, Take and Where
' each record a setting in the protected fields and return the same instance. Execute then passes
' all the settings to FilterWithAdditionalRequisites in one call. Subclasses override
' PrepareExecution to add conditions to FExpression or to refuse the query, and a refusal leaves
' an empty list rather than Nothing. Call order matters: Where replaces the expression, so calling
' it after SetOptions drops the active-state condition.
Imports TelreLor.WebAccess.Management
Imports SBRSE

Friend Class GeneralReferenceQuery
    Implements IReferenceQuery

    Protected FReference As API.Reference
    Protected FTakeCount As Integer
    Protected FSkipCount As Integer
    Protected FSelectRequisites As List(Of String)
    Protected FFilterRequisites As IEnumerable(Of String)
    Protected FFilterValue As String
    Protected FSortRequisite As String
    Protected FSortDirection As API.SortDirection
    Protected FQueryOptions As ReferenceQueryOption
    Protected FExpression As String
    Protected FResult As List(Of API.ReferenceRecord)

    Public Sub New(ByVal Reference As API.Reference)

        Me.FReference = Reference
        Me.FResult = Nothing
        Me.FSkipCount = 0
        Me.FTakeCount = -1
        Me.FFilterValue = ""
        Me.FFilterRequisites = Nothing
        Me.FSelectRequisites = New List(Of String)
        Me.FSortRequisite = ""
        Me.FSortDirection = API.SortDirection.Ascending
        Me.FQueryOptions = ReferenceQueryOption.None
        Me.FExpression = ""
    End Sub

    Protected Overridable Function PrepareExecution() As Boolean
        ' The full-display check only runs on mobile when no filter value is set. This method
        ' returns True either way, so any effect comes from the check call itself.
        If Utils.IsMobile Then
            If String.IsNullOrEmpty(Me.FFilterValue) Then
                Utils.CheckReferenceCanBeShownInFull(Me.FReference.Name, True)
            End If
        End If
        Return True
    End Function

    Public ReadOnly Property Result As IEnumerable(Of API.ReferenceRecord) Implements IReferenceQuery.Result
        Get
            ' Holds Nothing until Execute has run.
            Return Me.FResult
        End Get
    End Property

    Public Overridable Function Execute() As Integer Implements IReferenceQuery.Execute
        If Me.PrepareExecution() Then
            ' Distinct removes duplicate requisite names, which appear because Filter, OrderBy and
            ' Select all add to the same list. The additional-requisites option is read by masking
            ' FQueryOptions.
            Me.FResult = Me.FReference.FilterWithAdditionalRequisites(Me.FExpression, Me.FSelectRequisites.Distinct(), Me.FSortRequisite, Me.FSortDirection, Me.FSkipCount, Me.FTakeCount, , Me.FFilterValue, Me.FFilterRequisites, (Me.FQueryOptions And ReferenceQueryOption.UseAdditionalRequisites) = ReferenceQueryOption.UseAdditionalRequisites)
        Else
            Me.FResult = New List(Of API.ReferenceRecord)()
        End If
        Return Me.FResult.Count
    End Function

    Public Function Filter(Requisites As IEnumerable(Of String), Value As String) As IReferenceQuery Implements IReferenceQuery.Filter
        ' Filter requisites are also selected so that their values come back. A second Filter call
        ' replaces the filter, but the earlier requisites stay in the selection.
        Me.FSelectRequisites.AddRange(Requisites)
        Me.FFilterRequisites = Requisites
        Me.FFilterValue = Value
        Return Me
    End Function

    Public Function OrderBy(Requisite As String, Optional Direction As API.SortDirection = API.SortDirection.Ascending) As IReferenceQuery Implements IReferenceQuery.OrderBy
        Me.FSelectRequisites.Add(Requisite)
        Me.FSortRequisite = Requisite
        Me.FSortDirection = Direction
        Return Me
    End Function

    Public Function [Select](Requisites As IEnumerable(Of String)) As IReferenceQuery Implements IReferenceQuery.Select
        Me.FSelectRequisites.AddRange(Requisites)
        Return Me
    End Function

    Public Function SetOptions(Options As ReferenceQueryOption) As IReferenceQuery Implements IReferenceQuery.SetOptions
        Me.FQueryOptions = Options
        ' With an empty expression this gives a bare state-equals-active condition. With an
        ' existing expression "X" it gives "X & " followed by that condition.
        If (Options And ReferenceQueryOption.OnlyActiveRecords) = ReferenceQueryOption.OnlyActiveRecords Then
            If String.IsNullOrEmpty(Me.FExpression) Then
                Me.FExpression &= String.Format("[{0}]=""{1}""", SBRSE.Constants.MainSectionRequisites.REQ_STATE, SBRSE.Constants.MainSectionRequisites.REQ_STATE_ACTIVE)
            Else
                Me.FExpression &= String.Format(" & [{0}]=""{1}""", SBRSE.Constants.MainSectionRequisites.REQ_STATE, SBRSE.Constants.MainSectionRequisites.REQ_STATE_ACTIVE)
            End If
        End If
        Return Me
    End Function

    Public Function Skip(SkipCount As Integer) As IReferenceQuery Implements IReferenceQuery.Skip
        Me.FSkipCount = SkipCount
        Return Me
    End Function

    Public Function Take(TakeCount As Integer) As IReferenceQuery Implements IReferenceQuery.Take
        Me.FTakeCount = TakeCount
        Return Me
    End Function

    Public Function Where(Expression As String) As IReferenceQuery Implements IReferenceQuery.Where
        ' This overwrites whatever SetOptions or earlier calls put into the expression.
        Me.FExpression = Expression
        Return Me
    End Function

End Class
