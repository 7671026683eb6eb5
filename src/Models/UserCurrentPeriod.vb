Imports SBRSE.DesignPatterns
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management

Namespace Models
    <Serializable()>
    Public Class UserCurrentPeriod
        ''' <summary>
        ''' Period type read from the API object; it decides which source field fills PeriodLength.
        ''' </summary>
        Public PeriodType As UserCurrentPeriodType
        Public PeriodLength As Integer
        Public Period As DatePeriod
        ''' <summary>
        ''' Flattens an API current-period object into this serializable model. Passing Nothing
        ''' throws NullReferenceException at the first member access.
        ''' </summary>
        Public Sub New(ByVal CurrentPeriod As API.UserCurrentPeriod)
            PeriodType = CurrentPeriod.Type
            ' Sliding periods take their length from SlidingPeriodDays. Other period types use
            ' Length.
            If PeriodType = API.UserCurrentPeriodType.SlidingPeriod Then
                PeriodLength = CurrentPeriod.SlidingPeriodDays
            Else
                PeriodLength = CurrentPeriod.Length
            End If
            Period = CurrentPeriod.Period
        End Sub


    End Class

End Namespace
