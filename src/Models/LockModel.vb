' A serializable snapshot of a lock: whether it is held, when, by whom, and whether by the current
' user. It can be copied from an ILock or built from explicit values. Copy returns a shallow
' clone; since the fields are values and strings, the copy can be changed without affecting the
' original.
Imports TelreLor.WebAccess.API


Namespace Models
    <Serializable()> _
    Public Class LockModel
        Public IsLocked As Boolean
        Public LockTime As DateTime
        Public LockedByUser As String
        Public IsLockedByMe As Boolean

        Sub New(Lock As ILock)
            Me.IsLocked = Lock.IsLocked
            Me.LockTime = Lock.LockTime
            Me.LockedByUser = Lock.LockedByUser
            Me.IsLockedByMe = Lock.IsLockedByMe
        End Sub

        Sub New(IsLocked As Boolean, Optional LockTime As DateTime = Nothing, Optional LockedByUser As String = "", Optional Context As Context = Nothing)
            Me.IsLocked = IsLocked
            ' For a held lock, Context must be supplied, because the owner is compared with
            ' Context.CurrentUser.Name through ToUpper, ignoring case. For a free lock, Context is
            ' ignored, the time is reset to MinValue and the user to an empty string.
            If IsLocked Then
                Me.LockTime = LockTime
                Me.LockedByUser = LockedByUser
                IsLockedByMe = LockedByUser.ToUpper() = Context.CurrentUser.Name.ToUpper()
            Else
                Me.LockTime = DateTime.MinValue
                Me.LockedByUser = ""
                IsLockedByMe = False
            End If
        End Sub

        Friend Function Copy() As LockModel
            Return DirectCast(MemberwiseClone(), LockModel)
        End Function
    End Class
End Namespace
