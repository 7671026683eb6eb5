' Caches two things for each user ID: the extensions that user may use, and the available-objects
' settings merged from them. Reference access and visibility questions are answered from those
' merged settings. The user ID comes from Context and is 0 when there is none, and user 0 gets
' every extension unfiltered. The current extension name lives in the session, while CardSettings
' records the extension that served a card in the request's HttpContext.Items, where
' LocalizationSource looks first. ReloadExtension empties both caches so the next access rebuilds
' them.
Imports TelreLor.WebAccess.Settings
Imports System
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Web
Public Class Extension

#Region "Static Privates"

       ''' <summary>
       ''' Maps a user ID to the extensions that passed the group and license checks, keyed by
       ''' extension name. Concurrent first requests for one user may both run a fill, and the later
       ''' store wins; entries are removed only by ReloadExtension.
       ''' </summary>
       Private Shared FUserExtensionsCache As New ConcurrentDictionary(Of Integer, Dictionary(Of String, Settings.Extension))

       ''' <summary>
       ''' Maps a user ID to the settings merged from DefaultSettings and that user's extensions.
       ''' </summary>
       Private Shared FUserAvailableObjectsCache As New ConcurrentDictionary(Of Integer, Settings.AvailableObjectsSettings)

       Private Shared ReadOnly Property UserExtensionsCache(ByVal UserID As Integer) As Dictionary(Of String, Settings.Extension)
           Get
               ' The fill stores the entry, so after it runs the key is always present for the
               ' lookup below.
               If Not FUserExtensionsCache.ContainsKey(UserID) Then
                   FillUserExtensionsCache(UserID)
               End If

               Return FUserExtensionsCache(UserID)
           End Get
       End Property

       Private Shared ReadOnly Property UserAvailableObjectsCache(ByVal UserID As Integer) As Settings.AvailableObjectsSettings
           Get
               If Not FUserAvailableObjectsCache.ContainsKey(UserID) Then
                   FillUserAvailableObjectsCache(UserID)
               End If
               Return FUserAvailableObjectsCache(UserID)
           End Get
       End Property

       Private Shared Sub FillUserExtensionsCache(ByVal UserID As Integer)
           Dim UserExtensions As New Dictionary(Of String, Settings.Extension)

           ' The list is filled first and stored after, so no caller sees it half filled. It
           ' replaces what a nested fill (from the extensions' first load) stored meanwhile.
           If Not FUserExtensionsCache.ContainsKey(UserID) Then

               For Each extensionItem As KeyValuePair(Of String, Settings.Extension) In Settings.Extension.Extensions
                   ' User 0 takes each extension unchecked, so the group and license checks below
                   ' run only for a nonzero user ID.
                   If UserID = 0 Then
                       UserExtensions.Add(extensionItem.Key, extensionItem.Value)
                   Else
                       ' Both checks are computed before the AndAlso, so CheckLicense is invoked
                       ' even for an extension whose group check has already failed.
                       Dim isAllowed As Boolean = IsExtensionAllow(extensionItem.Value)
                       Dim licenseMatch As Boolean = CheckExtensionLicense(extensionItem.Value)

                       If isAllowed AndAlso licenseMatch Then
                           UserExtensions.Add(extensionItem.Key, extensionItem.Value)
                       End If
                   End If
               Next
               FUserExtensionsCache(UserID) = UserExtensions
           End If
       End Sub

       Private Shared Sub FillUserAvailableObjectsCache(ByVal UserID As Integer)
           Dim UserAvailableObjects As New Settings.AvailableObjectsSettings(Nothing, Nothing)

           ' As the extensions list, the settings are stored only once they are complete.
           If Not FUserAvailableObjectsCache.ContainsKey(UserID) Then
               UserAvailableObjects.AddRange(Settings.Extension.DefaultSettings.AvailableObjectsSettings)
               ' These are the extensions of the Context's current user, the same user whose ID
               ' AvailableObjectsSettings passes in.
               For Each ExtensionItem As KeyValuePair(Of String, Settings.Extension) In Extensions
                   UserAvailableObjects.AddRange(ExtensionItem.Value.AvailableObjectsSettings)
               Next
               FUserAvailableObjectsCache(UserID) = UserAvailableObjects
           End If
       End Sub

       ''' <summary>
       ''' Allows an extension only when the current user is in at least one of its AllowGroups and
       ''' in none of its DenyGroups. With no Context or an empty AllowGroups both flags stay False,
       ''' so the result is False. Example: a user in groups A and B, with AllowGroups {A} and
       ''' DenyGroups {B}, gives True AndAlso Not True, which is False.
       ''' </summary>
       Private Shared Function IsExtensionAllow(ByVal Ext As Settings.Extension) As Boolean
           Dim InAllowGroup As Boolean = False
           Dim InDenyGroup As Boolean = False

           If Context IsNot Nothing AndAlso Ext.AllowGroups.Length > 0 Then
               For Each i_Group As String In Ext.AllowGroups
                   ' One match settles the flag, so the loop stops at the first matching group.
                   If Context.Users.IsUserMemberOfGroup(Context.CurrentUser, i_Group) Then
                       InAllowGroup = True
                       Exit For
                   End If
               Next

               For Each i_Group As String In Ext.DenyGroups
                   If Context.Users.IsUserMemberOfGroup(Context.CurrentUser, i_Group) Then
                       InDenyGroup = True
                       Exit For
                   End If
               Next
           End If

           Return InAllowGroup AndAlso Not InDenyGroup
       End Function

       ''' <summary>
       ''' Asks the extension's own CheckLicense method when it has an interface instance and such a
       ''' method; otherwise the extension counts as licensed. An ArgumentNullException passes
       ''' without logging, any other exception is logged, and both fall through to True.
       ''' </summary>
       Private Shared Function CheckExtensionLicense(ByVal Ext As Settings.Extension) As Boolean
           Try
               If Ext.InterfaceInstance IsNot Nothing AndAlso Ext.GetMethod("CheckLicense") IsNot Nothing Then
                   Return CBool(Ext.InvokeMethod("CheckLicense", Nothing))
               End If
           Catch ex As ArgumentNullException
           Catch exc As Exception
               Log.LogException(exc)
           End Try

           Return True
       End Function

#End Region

#Region "Statics"

       ''' <summary>
       ''' Returns Nothing for an empty name or for one missing from the current user's filtered
       ''' list, so a hidden extension looks the same as an unknown one.
       ''' </summary>
       Public Shared ReadOnly Property Extensions(ByVal ExtensionName As String) As Settings.Extension
           Get
               Dim UserID As Integer = 0

               If Context IsNot Nothing Then
                   UserID = Context.CurrentUser.ID
               End If

               ' The name is checked first because the Dictionary indexer throws for a missing
               ' key.
               If Not String.IsNullOrEmpty(ExtensionName) AndAlso UserExtensionsCache(UserID).ContainsKey(ExtensionName) Then
                   Return UserExtensionsCache(UserID)(ExtensionName)
               Else
                   Return Nothing
               End If
           End Get
       End Property

       Public Shared Sub ReloadExtension(ByVal ExtensionName As String)
           ' The caches are cleared only after the reload, so the next access rebuilds them from
           ' the reloaded extensions, and the clear affects every user.
           Settings.Extension.ReloadExtension(ExtensionName)

           'Check: В тех случаях, когда в рамках пратформы бибилиотека расширений загружается и выгружается (например, в модели сборок
           'библиотек с интерфейсами), приходится очищать внутренние списки.
           FUserAvailableObjectsCache.Clear()
           FUserExtensionsCache.Clear()
       End Sub

       ''' <summary>
       ''' Returns the cached dictionary itself, so any change a caller makes to it alters that
       ''' user's cache.
       ''' </summary>
       Public Shared ReadOnly Property Extensions As Dictionary(Of String, Settings.Extension)
           Get
               Dim UserID As Integer = 0

               If Context IsNot Nothing Then
                   UserID = Context.CurrentUser.ID
               End If

               Return UserExtensionsCache(UserID)
           End Get
       End Property

       Public Shared ReadOnly Property AvailableObjectsSettings As Settings.AvailableObjectsSettings
           Get
               Dim UserID As Integer = 0

               If Context IsNot Nothing Then
                   UserID = Context.CurrentUser.ID
               End If

               Return UserAvailableObjectsCache(UserID)
           End Get
       End Property


       ''' <summary>
       ''' A null name gives False. A name missing from References, or a null References, counts as
       ''' readable, and only a listed entry whose AccessMode is at or below ItemAccessMode.None is
       ''' refused.
       ''' </summary>
       Public Shared ReadOnly Property IsReferenceAvailableForRead(ByVal ReferenceName As String)
           Get
               If ReferenceName Is Nothing Then
                   Return False
               End If
               With AvailableObjectsSettings
                   If Not .References Is Nothing Then
                       If .References.Contains(ReferenceName) Then
                           If .References(ReferenceName).AccessMode <= ItemAccessMode.None Then
                               Return False
                           End If
                       End If
                   End If
               End With
               Return True
           End Get
       End Property

       Public Shared ReadOnly Property IsReferenceVisibile(ByVal ReferenceName As String)
           Get
               With AvailableObjectsSettings
                   If Not .References Is Nothing AndAlso .References.Contains(ReferenceName) Then
                       Return .References(ReferenceName).IsVisible
                   End If
               End With
               Return True 'по умолчанию - видим
           End Get
       End Property


       ''' <summary>
       ''' Starts writable. A listed entry with AccessMode at or below ItemAccessMode.ReadOnly makes
       ''' it read-only, and names not listed keep the starting True.
       ''' </summary>
       Public Shared ReadOnly Property IsReferenceAvailableForWrite(ByVal ReferenceName As String) As Boolean
           Get
               Dim IsWritable As Boolean = True

               With AvailableObjectsSettings
                   If Not .References Is Nothing Then
                       If .References.Contains(ReferenceName) Then
                           If .References(ReferenceName).AccessMode <= ItemAccessMode.ReadOnly Then
                               IsWritable = False
                           End If
                       Else
                           If .References.RemainsAccessMode > ItemAccessMode.ReadOnly Then
                               IsWritable = True
                           End If
                       End If
                   End If
               End With

               ' CanChange is asked only when the settings allow writing, there is a Context and
               ' the reference exists. It then has the last word.
               If IsWritable AndAlso Context IsNot Nothing AndAlso Context.References.IsReferenceExist(ReferenceName) Then
                   Return Context.References(ReferenceName).CanChange
               Else
                   Return IsWritable
               End If

           End Get
       End Property


       ''' <summary>
       ''' Расширение, связанное с текущей страницей сайта
       ''' </summary>
       Public Shared Property Current() As Settings.Extension
           Get
               Dim CurrExt As Settings.Extension = Nothing
               Dim ExtName As String = CurrentExtensionName

               ' With no name in the session, the DefaultExtension parameter is used and saved
               ' there, so later calls in that session skip this lookup. Without a Context nothing
               ' is saved, and each call reads the parameter again.
               If String.IsNullOrEmpty(ExtName) Then
                   ExtName = API.Application.Settings.CustomParam("DefaultExtension")
                   CurrentExtensionName = ExtName
               End If

               ' A name missing from the current user's extensions, or a null parameter, gives
               ' Nothing here, and DefaultSettings is returned instead.
               CurrExt = Extensions(ExtName)
               If CurrExt Is Nothing Then
                   CurrExt = Settings.Extension.DefaultSettings
               End If

               Return CurrExt
           End Get
           Set(ByVal value As Settings.Extension)
               ' Only the name is stored, so the getter looks it up again in the user's list and
               ' may still fall back to DefaultSettings.
               CurrentExtensionName = value.Name
           End Set
       End Property


       ''' <summary>
       ''' Picks the extension for localized text in a fixed order: first the card extension
       ''' recorded in this request's Items by CardSettings, then the ext query parameter, then
       ''' Current. Example: if Items holds an extension the user cannot see and ext names a visible
       ''' one, the first step yields nothing and the ext extension is returned.
       ''' </summary>
       Public Shared ReadOnly Property LocalizationSource() As Settings.Extension
           Get
               If HttpContext.Current.Items.Contains("CurrentCardExtension") Then
                   Dim CurrentCardExtension As String = CStr(HttpContext.Current.Items("CurrentCardExtension"))
                   If Not CurrentCardExtension Is Nothing Then
                       ' DefaultSettings is matched by name directly, so it is returned without
                       ' being looked up in the user's list.
                       If CurrentCardExtension = Settings.Extension.DefaultSettings.Name Then
                           Return Settings.Extension.DefaultSettings
                       ElseIf Extensions.ContainsKey(CurrentCardExtension) Then
                           Return Extensions(CurrentCardExtension)
                       End If
                   End If
               End If
               If Not String.IsNullOrEmpty(HttpContext.Current.Request.QueryString("ext")) Then
                   Dim ext As String = HttpContext.Current.Request.QueryString("ext")
                   If Extensions.ContainsKey(ext) Then
                       Return Extensions(ext)
                   End If
               End If

               Return Extension.Current
           End Get
       End Property

       Public Shared Function InvokeMethod(ByVal MethodName As String, ByVal ParamArray Params() As Object) As Object
           ' The method runs on whichever extension LocalizationSource picks, so the target
           ' follows the request's card and ext parameter.
           Return LocalizationSource.InvokeMethod(MethodName, Params)
       End Function

       Public Shared ReadOnly Property CardSettings(ByVal CardType As String, Optional ByVal Code As String = Nothing, Optional ByVal View As String = Nothing) As Settings.CardSettings
           Get
               Dim Key As New CardContainerKey
               Key.Name = CardType
               Key.Code = Code
               Key.View = View
               Key.ExtensionName = Current.Name
               Dim ret As Settings.CardSettings = Settings.Extension.SelectCard(Key)
               ' Recording the chosen card's extension per request makes later LocalizationSource
               ' and InvokeMethod calls in the same request use that extension.
               HttpContext.Current.Items("CurrentCardExtension") = ret.ExtensionName
               Return ret
           End Get
       End Property

        
       Public Shared ReadOnly Property CardSettings() As Settings.CardSettings
           Get
               ' The key is built from the current request URL instead of explicit arguments, and
               ' the result is recorded the same way as in the keyed overload.
               Dim Key As CardContainerKey = TelreLor.WebAccess.Settings.CardContainerKey.FromURL()
               Dim ret As Settings.CardSettings = Settings.Extension.SelectCard(Key)
               HttpContext.Current.Items("CurrentCardExtension") = ret.ExtensionName
               Return ret
           End Get
       End Property

#Region "CurrentExtension"

       Private Shared Property CurrentExtensionName() As String
           Get
               ' The name is kept per session. With no Context it reads as Nothing and writes are
               ' dropped.
               If Context IsNot Nothing Then
                   Return CStr(Context.Session("CurrentExtensionName"))
               End If
               Return Nothing
           End Get
           Set(ByVal value As String)
               If Context IsNot Nothing Then
                   Context.Session("CurrentExtensionName") = value
               End If
           End Set
       End Property

#End Region

       ''' <summary>
       ''' Looks up the folder ID as a string key (42 becomes "42"), first in the current
       ''' extension's covers and then in the common ones. Returns Nothing when neither has it.
       ''' </summary>
       Public Shared Function GetFolderCover(ByVal FolderID As Int32) As FolderCoverSettings
           If Current.FolderCoverSettings.Contains(CStr(FolderID)) Then
               Return Current.FolderCoverSettings(CStr(FolderID))
           End If

           If Settings.Extension.CommonFolderCoverSettings.Contains(CStr(FolderID)) Then
               Return Settings.Extension.CommonFolderCoverSettings(CStr(FolderID))
           End If

           Return Nothing
       End Function

#End Region
   End Class
