' Adds a lock snapshot to the base model, but only the constructor taking a BaseDataObject fills
' it, so the ID-and-type constructor leaves Lock as Nothing.
Imports TelreLor.WebAccess.API

Namespace Models
    <Serializable()> _
    Public MustInherit Class BaseLockedObject
        Inherits BaseObjectModel
        Public [Lock] As LockModel

        Sub New(ID As Integer, Type As ObjectType)
            MyBase.New(ID, Type)
        End Sub

        Sub New(ByVal BaseObject As BaseDataObject)
            MyBase.New(BaseObject)
            Me.Lock = New LockModel(BaseObject.GlobalLock)
        End Sub

    End Class
End Namespace
