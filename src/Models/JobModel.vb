' Extends the work model with job fields: job state, kind, performer, task, workflow block, and
' the standard route code of the leading task. The base constructor runs first, and this
' constructor then fills both the shared and the job-specific fields from the same Job.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management


Namespace Models
    <Serializable()> _
    Public Class JobModel
        Inherits CustomWorkModel
        Public JobState As CustomWork.WorkState
        Public Kind As Job.JobKind
        Public PerformerID As Integer
        Public TaskID As Integer
        Public WorkflowBlockID As Integer
        Public LeadTaskStandartRouteCode As String

        ''' <summary>
        ''' The base constructor already copies the shared work fields, and they are assigned again
        ''' here from the job.
        ''' </summary>
        Sub New(Job As Job)
            MyBase.New(Job)
            With Job
                AuthorID = If(.Author Is Nothing, 0, .Author.ID)
                Created = .Created
                Deadline = .Deadline
                Importance = .Importance
                InitiatorID = .Initiator.ID
                JobState = .JobState
                Kind = .Kind
                LeaderJobID = .LeaderJobID
                LeaderTaskID = .LeaderTaskID
                MainTaskID = .MainTaskID
                Modified = .Modified
                ' Performer is read directly, unlike Author, so it must be present.
                PerformerID = .Performer.ID
                State = .State
                Subject = .Subject
                TaskID = .TaskID
                WorkflowBlockID = .WorkflowBlockID
                ' Filled from the job's standard-route requisite by GetLeadTaskStandardRouteCode.
                LeadTaskStandartRouteCode = GetLeadTaskStandardRouteCode(Job)
                Encoding = .EncryptionType
                PluginName = If(Not .IsEncrypted OrElse String.IsNullOrEmpty(.EncryptionPluginName), "", Utils.StrToBase64(.EncryptionPluginName))
            End With
        End Sub

        Private Function GetLeadTaskStandardRouteCode(ByVal Job As Job) As String
            ' The requisite's record code is used. A Nothing code becomes an empty string, and
            ' surrounding spaces are trimmed, so the code "   R1" becomes "R1".
            Dim code As String = Job.Requisites(SBRSE.Constants.CustomWorkRequisites.REQ_STANDARD_ROUTE).ReferenceRecordCode
            Return If(code, "").Trim()
        End Function

    End Class
End Namespace
