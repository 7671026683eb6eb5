' Flattens a job into notification fields: ID, subject, deadline, initiator and performer full
' names, and single-letter codes for kind and importance. The two shared mappers throw
' ArgumentException for any enum value they do not list, so an unlisted kind or importance makes
' construction fail.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management
Imports TelreLor.WebAccess.Settings
Imports TelreLor.WebAccess.API.Diagnostics

Namespace Models
    Public Class JobNotification
        Public ID As Integer
        Public Subject As String
        Public JobKind As String
        Public Deadline As DateTime
        Public Importance As String
        Public Initiator As String
        Public Performer As String
        ''' <summary>
        ''' Information maps to "J", not "I". Notification and Normal importance both use "N", but
        ''' they land in separate fields.
        ''' </summary>
        Private Shared Function Kind2String(ByVal Kind As Job.JobKind) As String
            Select Case Kind
                Case Job.JobKind.Cognitive
                    Return "C"
                Case Job.JobKind.Information
                    Return "J"
                Case Job.JobKind.Notification
                    Return "N"
            End Select
            Throw New ArgumentException()
        End Function
        Private Shared Function Importance2String(ByVal Importance As CustomWork.WorkImportance) As String
            Select Case Importance
                Case CustomWork.WorkImportance.High
                    Return "H"
                Case CustomWork.WorkImportance.Low
                    Return "L"
                Case CustomWork.WorkImportance.Normal
                    Return "N"
            End Select
            Throw New ArgumentException()
        End Function
        ''' <summary>
        ''' The initiator and performer are read for their full names, so both must be set on the
        ''' job.
        ''' </summary>
        Public Sub New(ByVal Job As Job)
            ID = Job.ID
            Subject = Job.Subject
            JobKind = Kind2String(Job.Kind)
            Deadline = Job.Deadline
            Importance = Importance2String(Job.Importance)
            Initiator = Job.Initiator.FullName
            Performer = Job.Performer.FullName
        End Sub

    End Class
End Namespace
