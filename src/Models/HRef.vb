' Compact reference to a data object: a one-letter type code, a numeric ID, a reference name for
' reference records, and a description. Constructors derive the letter through ObjectType2Char,
' Equals compares letter, ID and description, and GetObject turns the letter back into a lookup
' through the session context.
Imports TelreLor.WebAccess.API

Namespace Models
    Public Class HRef
        Implements IEquatable(Of HRef)
        Public Type As Char
        Public ID As Integer
        Public ReferenceName As String
        Public Description As String

        ''' <summary>
        ''' Any object type not listed here raises ArgumentException, so constructing from such an
        ''' object fails.
        ''' </summary>
        Private Shared Function ObjectType2Char(ByVal Type As ObjectType) As Char
            Select Case Type
                Case ObjectType.Task
                    Return "T"
                Case ObjectType.Job
                    Return "J"
                Case ObjectType.Folder
                    Return "F"
                Case ObjectType.Document
                    Return "E"
                Case ObjectType.ReferenceRecord
                    Return "R"
                Case ObjectType.Comment
                    Return "C"
                Case ObjectType.WorkPlan
                    Return "W"
            End Select
            Throw New ArgumentException()
        End Function

        Public Sub New()

        End Sub

        ''' <summary>
        ''' RefName defaults to an empty string and is stored as given, whatever the type.
        ''' </summary>
        Public Sub New(ByVal ObjID As Integer, ByVal ObjType As ObjectType, ByVal ObjDescription As String, Optional ByVal RefName As String = "")
            Me.ID = ObjID
            Me.Type = ObjectType2Char(ObjType)
            Me.ReferenceName = RefName
            Me.Description = ObjDescription
        End Sub

        Public Sub New(ByVal Obj As BaseDataObject)
            Me.Type = ObjectType2Char(Obj.Type)
            Me.ID = Obj.ID
            ' Only reference records get a ReferenceName, taken from their parent reference's
            ' name.
            If Obj.Type = ObjectType.ReferenceRecord Then Me.ReferenceName = DirectCast(Obj, API.ReferenceRecord).ParentReference.Name
            Me.Description = Obj.Name
        End Sub

        ''' <summary>
        ''' ReferenceName counts only for the "R" letter. Passing Nothing throws
        ''' NullReferenceException, since other's fields are read directly.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As HRef) As Boolean Implements System.IEquatable(Of HRef).Equals
            If Me.Type <> other.Type OrElse Me.ID <> other.ID OrElse Me.Description <> other.Description OrElse _
                (Me.Type = "R" AndAlso Me.ReferenceName <> other.ReferenceName) Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Only E, F, J, R and T resolve; C, W and any other letter return Nothing. The "R" case
        ''' needs ReferenceName to pick the reference before looking up the ID.
        ''' </summary>
        Public Function GetObject() As BaseDataObject
            Select Case Type
                Case "E"
                    Return WebSession.Context.EDocuments.GetDocumentByID(ID)
                Case "F"
                    Return WebSession.Context.Folders.GetFolderByID(ID)
                Case "J"
                    Return WebSession.Context.Jobs.GetJobByID(ID)
                Case "R"
                    Return WebSession.Context.References.Reference(ReferenceName).GetRecordByID(ID)
                Case "T"
                    Return WebSession.Context.Tasks.GetTaskByID(ID)
            End Select
            Return Nothing
        End Function

    End Class
End Namespace
