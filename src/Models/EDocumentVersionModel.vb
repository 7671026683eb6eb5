Imports TelreLor.WebAccess.API

Namespace Models
    ''' <summary>
    ''' Serializable snapshot of one document version with its editor, global lock and database
    ''' lock. It does not derive from BaseObjectModel, so it carries ID and IsNew itself.
    ''' </summary>
    <Serializable()> _
    Public Class EDocumentVersionModel
        Public ID As Integer
        Public AuthorID As Integer
        Public AuthorFullName As String
        Public CurrentLifestage As Integer
        Public Editor As EDocumentEditorModel
        Public IsHidden As Boolean
        Public IsNew As Boolean
        Public IsSigned As Boolean
        Public SignType As SignType
        Public Note As String
        Public Number As Integer
        Public Size As Integer
        Public LastModifiedText As DateTime
        Public [Lock] As LockModel
        Public DatabaseLock As LockModel

        Public Sub New(Version As EDocumentVersion)

            With Version
                ID = .ID
                ' Author must be set, because its ID and full name are read without a check.
                AuthorID = .Author.ID
                AuthorFullName = .Author.FullName
                Editor = New EDocumentEditorModel(.Editor)
                IsHidden = .IsHidden
                IsNew = .IsNew
                IsSigned = .IsSigned
                SignType = .SignType
                CurrentLifestage = .CurrentLifeStage
                Note = .Note
                Number = .Number
                Size = .Size
                LastModifiedText = .ModifiedText
                [Lock] = New LockModel(.GlobalLock)
                DatabaseLock = New LockModel(.DatabaseLock)
            End With
        End Sub
    End Class
End Namespace
