' Adds folder content type and special-folder type to the locked base model. The ID-only
' constructor passes type 0 and leaves the lock and both folder types at their defaults.
Imports TelreLor.WebAccess.API


Namespace Models
    <Serializable()> _
    Public Class FolderModel
        Inherits BaseLockedObject
        Public ContentType As Folder.FolderContentType
        Public FolderType As Folder.SpecFolderType

        Sub New(ID As Integer)
            MyBase.New(ID, 0)
        End Sub

        Sub New(Fol As Folder)
            MyBase.New(Fol)
            Me.ContentType = Fol.ContentType
            Me.FolderType = Fol.FolderType
        End Sub
    End Class
End Namespace
