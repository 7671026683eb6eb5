' Turns one document version into display fields: an icon tag, a readable size with unit label,
' HTML-encoded note and names, and the enabled state plus localized refusal reason for the edit
' and return actions. Both action states are computed from the same lock, signature and access
' flags, and each is passed to GetCanClickReason, which reports the first blocking condition in a
' fixed priority order. Construction needs an active HTTP request for encoding and the web session
' for user lookup and localized strings.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management
Imports TelreLor.WebAccess.Settings
Imports System.Web

Namespace Models
Public Class EDocumentVersionViewModel
    Public Number As Integer
    Public Ico As String
    Public SignType As SignType
    Public LifeStage As EDocumentVersion.LifeStage
    Public Note As String
    Public TextModified As DateTime
    Public Size As String
    Public SizeLabel As String
    Public Author As String
    Public AuthorFullName As String
    Public Editor As String
    Public OpenForEdit_CanClick As Boolean
    Public OpenForEdit_CanClick_Reason As String
    Public OpenForEdit_OnClick As String
    Public ReturnDoc_CanClick As Boolean
    Public ReturnDoc_CanClick_Reason As String
    Public LockUnlock_OnClick As String
    Public LockUnlock_Text As String
    Public IsLocked As Boolean

    Public Sub New(ByVal EDoc As EDocumentModel, ByVal Ver As EDocumentVersionModel)
        Ico = GetImgDocType(Ver)
        Me.Number = Ver.Number
        Me.SignType = Ver.SignType
        Me.LifeStage = Ver.CurrentLifestage
        Me.Note = HTMLEncode(Ver.Note)
        Me.TextModified = Ver.LastModifiedText
        ' The thresholds are strict, so exactly 1024 bytes stays in bytes. For example, 1,572,864
        ' bytes divides by 1,048,576 to give 1.5, which formats as "1.5" with the MB label.
        If Ver.Size > 1024 Then
            If Ver.Size > 1024 * 1024 Then
                Dim sizeMb As Double = Ver.Size / (1024 * 1024)
                Me.Size = sizeMb.ToString(".##")
                Me.SizeLabel = Localization.GetResourceString("MB")
            Else
                Dim sizeKb As Double = Ver.Size / 1024
                Me.Size = sizeKb.ToString(".")
                Me.SizeLabel = Localization.GetResourceString("KB")
            End If
        Else
            Me.Size = Ver.Size.ToString()
            Me.SizeLabel = Localization.GetResourceString("BYTES")
        End If
        Dim VerAuthor As User = WebSession.Context.Users.GetUserByID(Ver.AuthorID)
        Me.Author = HTMLEncode(VerAuthor.Name)
        Me.AuthorFullName = HTMLEncode(VerAuthor.FullName)
        Me.Editor = HTMLEncode(Ver.Editor.Name)
        Dim canEditVersion As Boolean
        Dim isEDocLock, CanEditDBLock, isSigned, isSeansLock As Boolean
        isSigned = Ver.IsSigned
        ' This is True unless the version is database-locked by someone else and the user lacks
        ' full object access.
        CanEditDBLock = Not (Ver.DatabaseLock.IsLocked AndAlso Not WebSession.Context.HasObjectFullAccess AndAlso Not Ver.DatabaseLock.IsLockedByMe)
        isSeansLock = Ver.Lock.IsLocked
        Me.OpenForEdit_OnClick = "EditVersion(this,'{4}');"
        isEDocLock = EDoc.DatabaseLock.IsLocked
        ' Opening for edit rejects any database lock on the version, even one held by the current
        ' user.
        canEditVersion = EDoc.CanChange AndAlso Not isEDocLock AndAlso Not isSigned AndAlso Not Ver.DatabaseLock.IsLocked AndAlso Not isSeansLock
        ' The reason is taken before canEditVersion is reused for the return action, so each
        ' reason matches its own flag.
        Me.OpenForEdit_CanClick_Reason = GetCanClickReason(canEditVersion, EDoc.CanChange, CanEditDBLock, isEDocLock, isSigned, isSeansLock, EDoc, Ver)
        Me.OpenForEdit_CanClick = canEditVersion
        ' Returning the document tolerates a version database lock that the user may pass, meaning
        ' the user's own lock or a lock met with full object access.
        canEditVersion = EDoc.CanChange AndAlso CanEditDBLock AndAlso Not isSigned AndAlso Not isSeansLock AndAlso Not isEDocLock
        Me.ReturnDoc_CanClick_Reason = GetCanClickReason(canEditVersion, EDoc.CanChange, CanEditDBLock, isEDocLock, isSigned, isSeansLock, EDoc, Ver)
        Me.ReturnDoc_CanClick = canEditVersion
        Me.IsLocked = Ver.DatabaseLock.IsLocked
        ' The label offers the opposite of the current database lock state. IIf evaluates both
        ' resource lookups every time.
        Me.LockUnlock_Text = IIf(Ver.DatabaseLock.IsLocked, Localization.GetResourceString("UNLOCK_EDOCUMENT_VERSION"), Localization.GetResourceString("LOCK_EDOCUMENT_VERSION"))
        Me.LockUnlock_OnClick = "VerLockOrUnlock({0},{1},'{2}',{3});"
    End Sub

    Private Function HTMLEncode(ByVal S As String) As String
        Return HttpContext.Current.Server.HtmlEncode(S)
    End Function

    ''' <summary>
    ''' Builds an img tag whose source is chosen by the lowercased editor extension. On mobile the
    ''' alt text is the uppercased extension and the class becomes "VerIcon ico", for example "DOCX"
    ''' for docx. Elsewhere the alt is the editor name and the class is plain "VerIcon".
    ''' </summary>
    Private Function GetImgDocType(ByRef EVer As EDocumentVersionModel) As String
        Dim extension As String = EVer.Editor.Extension
        Dim Title = IIf(Utils.IsMobile(), extension.ToUpper(), EVer.Editor.Name)

        Return String.Format("<img class=""VerIcon{2}"" src=""{0}"" alt=""{1}"" />",
                Settings.View.ImgByExtension(extension.ToLower()),
                Title, IIf(Utils.IsMobile(), " ico", ""))

    End Function

    ''' <summary>
    ''' Returns an empty string when the action is allowed. Otherwise it picks the first match in
    ''' this order: no modify access, document lock, signed, version database lock, session lock, no
    ''' lock access. For example, a signed version that is also session-locked reports only
    ''' DOCVER_SIGNED.
    ''' </summary>
    Private Function GetCanClickReason(ByVal CanClick As Boolean, ByVal CanChange As Boolean,
                                       ByVal CanEditDBLock As Boolean, ByVal isEDocLock As Boolean,
                                       ByVal isSigned As Boolean, ByVal isSeansLock As Boolean,
                                       ByVal EDoc As EDocumentModel,
                                       ByVal Ver As EDocumentVersionModel) As String
        Dim Reason = ""
        If Not CanClick Then
            If Not CanChange Then
                Reason = Localization.GetSiteResourceString("DOCVER_NO_MODIFY_ACCESS")
            ElseIf isEDocLock Then
                Reason = String.Format(Localization.GetSiteResourceString("DOCVER_DOCUMENT_LOCKED"), EDoc.DatabaseLock.LockedByUser, EDoc.DatabaseLock.LockTime)
            ElseIf isSigned Then
                Reason = Localization.GetSiteResourceString("DOCVER_SIGNED")
            ElseIf Ver IsNot Nothing AndAlso Ver.DatabaseLock.IsLocked Then
                Reason = String.Format(Localization.GetSiteResourceString("DOCVER_VERSION_LOCKED"), Ver.DatabaseLock.LockedByUser, Ver.DatabaseLock.LockTime)
            ElseIf isSeansLock Then
                Reason = String.Format(Localization.GetSiteResourceString("DOCVER_VERSION_EDIT"), Ver.Lock.LockedByUser, Ver.Lock.LockTime)
            ElseIf Not CanEditDBLock Then
                Reason = Localization.GetSiteResourceString("DOCVER_NO_LOCK_ACCESS")
            End If
        End If
        Return Reason
    End Function


End Class
End Namespace
