' Flattens a CustomWork into a serializable model of IDs, dates, importance, state and encryption
' details. This sits on top of the ID, type and lock snapshot that the base constructor takes.
' Related objects such as the author and initiator are reduced to their IDs.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management


Namespace Models
    <Serializable()> _
    Public Class CustomWorkModel
        Inherits BaseLockedObject
        Public AuthorID As Integer
        Public [Created] As DateTime
        Public Deadline As DateTime
        Public Importance As CustomWork.WorkImportance
        Public InitiatorID As Integer
        Public LeaderJobID As Integer
        Public LeaderTaskID As Integer
        Public MainTaskID As Integer
        Public [Modified] As DateTime
        Public State As CustomWork.WorkState
        Public Subject As String
        Public Encoding As API.EncryptionType
        Public PluginName As String

        ''' <summary>
        ''' Json.NET leaves this field out, and the constructor never sets it.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()> _
        Public WorkTree As String

        Sub New(Work As CustomWork)

            MyBase.New(Work)

            With Work
                ' A missing author maps to ID 0, while Initiator is read directly and so must be
                ' present.
                AuthorID = If(.Author Is Nothing, 0, .Author.ID)
                [Created] = .Created
                Deadline = .Deadline
                Importance = .Importance
                InitiatorID = .Initiator.ID
                LeaderJobID = .LeaderJobID
                LeaderTaskID = .LeaderTaskID
                MainTaskID = .MainTaskID
                [Modified] = .Modified
                State = .State
                Subject = .Subject
                Encoding = .EncryptionType
                ' The plugin name is Base64-encoded only for encrypted work that has a name. In
                ' every other case it is an empty string.
                PluginName = If(Not .IsEncrypted OrElse String.IsNullOrEmpty(.EncryptionPluginName), "", Utils.StrToBase64(.EncryptionPluginName))
            End With
        End Sub

    End Class
End Namespace
