' Builds a serializable model of a task from a live Task object. It copies the task's timing,
' hierarchy, participants, route and encryption fields onto the inherited model fields.
Imports TelreLor.WebAccess.API

Namespace Models

    <Serializable> _
    Public Class TaskModel
        Inherits CustomWorkModel

        Public Performers As IEnumerable(Of Link)
        Public Observers As IEnumerable(Of Link)
        Public StandardRouteCode As String
        Public StandardRouteId As Integer?

        Public Sub New(Task As Task)
            MyBase.New(Task)
            With Task
                ' AuthorID becomes 0 for a task without an author; Initiator has no such check and
                ' must be set.
                AuthorID = If(.Author Is Nothing, 0, .Author.ID)
                Created = .Created
                Deadline = .Deadline
                Importance = .Importance
                InitiatorID = .Initiator.ID
                LeaderJobID = .LeaderJobID
                LeaderTaskID = .LeaderTaskID
                MainTaskID = .MainTaskID
                Modified = .Modified
                ' Observers and Performers are LINQ queries, evaluated when enumerated rather than
                ' here; each link carries only the user ID, with an empty name.
                Observers = From Observer As User In .Observers Select New Link(Observer.ID, ObjectType.User, "")
                ' Standard-routed tasks get no Performers. Otherwise each route step contributes
                ' its performer, so a user on two steps appears twice.
                Performers = If(.IsStandardRouted, Nothing, (From [Step] As RouteStep In .RouteSteps Select New Link([Step].Performer.ID, ObjectType.User, "")))
                StandardRouteCode = GetStandardRouteCode(Task)
                StandardRouteId = GetStandardRouteID(Task)
                State = .State
                Subject = .Subject
                Encoding = .EncryptionType
                ' Holds the Base64 form of the plugin name only for encrypted tasks with a
                ' non-empty plugin name; otherwise it is an empty string.
                PluginName = If(.IsEncrypted, If(String.IsNullOrEmpty(.EncryptionPluginName), "", Management.Utils.StrToBase64(.EncryptionPluginName)), "")
            End With
        End Sub

        ''' <summary>
        ''' Both helpers return Nothing unless the task is standard-routed and its route is present;
        ''' the route code is trimmed.
        ''' </summary>
        Private Function GetStandardRouteCode(Task As Task) As String
            If Task.IsStandardRouted AndAlso Task.StandardRoute IsNot Nothing Then
                Return Task.StandardRoute.Code.Trim
            End If
            Return Nothing
        End Function

        Private Function GetStandardRouteID(Task As Task) As Integer?
            GetStandardRouteID = Nothing
            If Task.IsStandardRouted AndAlso Task.StandardRoute IsNot Nothing Then
                GetStandardRouteID = Task.StandardRoute.ID
            End If
        End Function
    End Class
End Namespace
