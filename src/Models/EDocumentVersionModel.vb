' A serializable snapshot of one document version. It holds the author's ID and full name, an
' editor model, state flags, the number, the size, and two lock models: one from the global lock
' and one from the database lock. Copy gives a version model whose lock objects are separate from
' the original's.
Imports TelreLor.WebAccess.API

Namespace Models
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
                ' Author is read without a check, so every version passed in must have one.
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

        ''' <summary>
        ''' A copy with lock models of its own, so one user's lock state can be written into it
        ''' while the cached original stays as it was.
        ''' </summary>
        Friend Function Copy() As EDocumentVersionModel
            ' MemberwiseClone is shallow, so Editor is still shared with the original. Only the
            ' two lock models are replaced with copies.
            Dim Result = DirectCast(MemberwiseClone(), EDocumentVersionModel)
            Result.[Lock] = [Lock].Copy()
            Result.DatabaseLock = DatabaseLock.Copy()
            Return Result
        End Function
    End Class
End Namespace
