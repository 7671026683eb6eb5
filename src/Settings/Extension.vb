' Loads the interface settings for the current language: one default document from embedded
' resources and one extension per XML file in the language folder and its parent. Each extension
' is read into an Extension whose settings are layered over the defaults. Its cards, folder
' covers, reports, references, dialogs, folders and localization are merged into collections
' shared across all extensions. The shared constructor builds the defaults before the extension
' list, and later reloads repeat that order, because building an extension reads the default
' instance and the shared collections it creates.
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Xml.Linq
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management.Utils

Namespace Settings
    Public Class Extension
        ''' <summary>
        ''' Lock object for building the whole extension list and for reloading a single entry, so
        ''' two rebuilds never interleave.
        ''' </summary>
        Private Shared FExtensionListSync As New Object
        ''' <summary>
        ''' Built from the embedded default document without a base, and read by every extension
        ''' built with UseDefault as the base of its settings.
        ''' </summary>
        Private Shared FDefaultSettings As Extension = Nothing
        ''' <summary>
        ''' Keyed by tool panel type, or "Reference_refcode" and "Reference_refcode_refview" for
        ''' reference panels; filled only while the default document loads.
        ''' </summary>
        Private Shared FDefaultToolPanelSettings As New Dictionary(Of String, ToolPanelSettings)
        ''' <summary>
        ''' A deferred LINQ to XML query over the default document, so its Tab elements are read
        ''' from that tree each time it is enumerated.
        ''' </summary>
        Private Shared FDefaultCustomTabsNodes As IEnumerable(Of XElement)

        ''' <summary>
        ''' Keyed by each extension's name attribute, or by the GUID given to a file that has none.
        ''' </summary>
        Private Shared FExtensions As Dictionary(Of String, Extension)
        ''' <summary>
        ''' Holds every card from every loaded document, each tagged with its document's name.
        ''' SelectCard reads it, and a single-entry reload removes cards by that name.
        ''' </summary>
        Private Shared FCommonCardsSettings As New CardContainer
        ''' <summary>
        ''' Created when the default document loads; extensions then add only covers whose names it
        ''' does not already hold.
        ''' </summary>
        Private Shared FCommonFolderCoverSettings As FolderCoverSettingsCollection = Nothing

        ''' <summary>
        ''' Maps a per-language folder under the site root; any language other than en or ru gives
        ''' Nothing.
        ''' </summary>
        Public Shared ReadOnly Property ExtensionDir As String
            Get
                If API.Application.Language = ApplicationLanguage.en Then
                    Return HttpContext.Current.Server.MapPath("/Extensions/Conterra")
                ElseIf API.Application.Language = ApplicationLanguage.ru Then
                    Return HttpContext.Current.Server.MapPath("/Extensions/JALTAVEX")
                Else
                    Return Nothing
                End If
            End Get
        End Property


        Public Shared ReadOnly Property DefaultSettings As Extension
            Get
                Return FDefaultSettings
            End Get
        End Property

        Public Shared ReadOnly Property DefaultToolPanelSettings As Dictionary(Of String, ToolPanelSettings)
            Get
                Return FDefaultToolPanelSettings
            End Get
        End Property

        Public Shared ReadOnly Property DefaultCustomTabsNodes As IEnumerable(Of XElement)
            Get
                Return FDefaultCustomTabsNodes
            End Get
        End Property

        Public Shared ReadOnly Property Extensions As Dictionary(Of String, Extension)
            Get
                ' Loaded lazily, though the shared constructor normally fills it before any caller
                ' can reach this.
                If FExtensions Is Nothing Then
                    InitExtensionList()
                End If
                Return FExtensions
            End Get
        End Property

        ''' <summary>
        ''' Gives the folder above the language folder, so XML files lying directly in /Extensions
        ''' are loaded as well.
        ''' </summary>
        Private Shared Function ParentDirectory(DirPath As String) As String
            Dim DirInfo As DirectoryInfo = New DirectoryInfo(DirPath)
            Return DirInfo.Parent.FullName
        End Function

        Private Shared Sub InitExtensionList()
            Dim ext As Extension
            SyncLock (FExtensionListSync)
                ' The list is rebuilt from scratch, so extensions whose files were removed
                ' disappear on reload. A reload publishes it only when complete, so a reader never
                ' sees it empty or partly filled. The first load runs in the type's initializer,
                ' which no other thread can read through; its own log messages read the list as it
                ' is being built, as they would otherwise load it again and again.
                Dim ExtensionList As New Dictionary(Of String, Extension)
                If FExtensions Is Nothing Then FExtensions = ExtensionList
                ' The language folder is read first, so when both folders hold a file with the
                ' same name attribute, Add throws for the second one and the first is kept.
                Dim Directories() As String = {ExtensionDir, ParentDirectory(ExtensionDir)}
                For Each ExtDir As String In Directories
                    If Directory.Exists(ExtDir) Then
                        For Each FileName As String In Directory.GetFiles(ExtDir, "*.xml")
                            ' A "*.xml" search pattern also matches longer extensions such as
                            ' ".xmlx", so the exact extension is checked again here, ignoring
                            ' case.
                            If Path.GetExtension(FileName).ToLower = ".xml" Then
                                ' Localization files are loaded by the localization settings, not
                                ' as extensions; the check is case-sensitive and runs on the full
                                ' path.
                                If FileName.IndexOf(".localization.") = -1 Then
                                    Try
                                        ' Built with UseDefault left True, so each extension is
                                        ' layered over DefaultSettings.
                                        ext = CreateFromFile(FileName)
                                        ExtensionList.Add(ext.Name, ext)
                                        Log.LogInfo("INIT_EXTENSION_SUCCESS", FileName)
                                    Catch ex As Exception
                                        Log.LogException(New Exception(L("ERROR_INIT_EXTENSION", FileName, ex.Message)))
                                    End Try
                                End If
                            End If
                        Next
                    End If
                Next
                FExtensions = ExtensionList
            End SyncLock
        End Sub

        ''' <summary>
        ''' For any other language the defaults are not rebuilt and the previous instance is kept.
        ''' </summary>
        Private Shared Sub InitDefaultExtension()
            If API.Application.Language = ApplicationLanguage.en Then
                ' The default document is built without a base. It also fills the default tool
                ' panel settings and custom tabs, and it rebuilds the shared folder cover
                ' collection.
                FDefaultSettings = CreateFromString(My.Resources.DefaultSettings_en, False)
            ElseIf API.Application.Language = ApplicationLanguage.ru Then
                FDefaultSettings = CreateFromString(My.Resources.DefaultSettings_ru, False)
            End If
        End Sub

        ''' <summary>
        ''' Runs once, on the first use of any shared member, so the defaults and the list exist
        ''' before any caller reads them.
        ''' </summary>
        Shared Sub New()
            ReloadExtensions()
        End Sub

        Public Shared ReadOnly Property CommonFolderCoverSettings As FolderCoverSettingsCollection
            Get
                Return FCommonFolderCoverSettings
            End Get
        End Property

        Public Shared Sub ReloadExtensions()
            ' Every load adds its cards and folder covers to the shared collections again, so a
            ' reload of all of them starts from empty ones.
            FCommonCardsSettings = New CardContainer
            FCommonFolderCoverSettings = Nothing
            ' Must run before the list is built: extension documents read DefaultSettings, and the
            ' default document creates the folder cover collection they add to. Nothing was set
            ' just above, so that collection starts empty.
            InitDefaultExtension()
            InitExtensionList()
        End Sub

        ''' <summary>
        ''' Replaces one entry of the list by reading its file again; any failure leaves the list as
        ''' it was and is only logged.
        ''' </summary>
        Public Shared Sub ReloadExtension(ExtensionName As String)
            Dim ext As Extension
            Try
                ' Rebuilding the defaults first makes the reloaded file merge over the current
                ' default document.
                InitDefaultExtension()
                SyncLock (FExtensionListSync)
                    ' An unknown name, a missing file or one that no longer parses throws here,
                    ' before any card is removed. The error is caught below and logged, and the list
                    ' and the cards are left unchanged.
                    XDocument.Load(Extensions(ExtensionName).FileName)
                    FCommonCardsSettings.RemoveAllByExtensionName(ExtensionName)
                    ' Reads the path from the current entry; CreateFromFile with True adds the
                    ' file's cards back to the shared container under its name attribute.
                    ext = Extensions(ExtensionName)
                    ext = CreateFromFile(ext.FileName, True)
                    ' The old entry is replaced only after the file has parsed, so a failed parse
                    ' keeps the previous Extension in the list. The change is made on a copy that is
                    ' then published, so a reader never sees the list while it changes.
                    Dim ExtensionList As New Dictionary(Of String, Extension)(Extensions)
                    ExtensionList.Remove(ExtensionName)
                    ExtensionList.Add(ExtensionName, ext)
                    FExtensions = ExtensionList
                End SyncLock
            Catch ex As Exception
                ' Nothing is rethrown, so a caller cannot tell from the return whether the reload
                ' took effect.
                Log.LogException(New Exception(L("ERROR_INIT_EXTENSION", ExtensionName, ex.Message)))
            End Try
        End Sub

        ''' <summary>
        ''' Instances come only from CreateFromFile and CreateFromString, which both call
        ''' Initialize.
        ''' </summary>
        Private Sub New()
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return FName
            End Get
        End Property
        ''' <summary>
        ''' From the root's name attribute, or a new GUID when it is missing or empty, so unnamed
        ''' files never clash in the list.
        ''' </summary>
        Private FName As String


        Public ReadOnly Property FileName As String
            Get
                Return FFileName
            End Get
        End Property
        ''' <summary>
        ''' The source path of an extension, or empty for the default document built from a
        ''' resource.
        ''' </summary>
        Private FFileName As String

        Public ReadOnly Property Title As String
            Get
                Return FTitle
            End Get
        End Property
        Private FTitle As String

        Public ReadOnly Property Icon As String
            Get
                Return FIcon
            End Get
        End Property
        Private FIcon As String

        Public ReadOnly Property JSFile As String
            Get
                Return FJSFile
            End Get
        End Property
        ''' <summary>
        ''' Taken from the jsfile attribute as is, so it is Nothing when the attribute is missing,
        ''' unlike Title and Icon.
        ''' </summary>
        Private FJSFile As String

        ''' <summary>
        ''' An explicit version attribute wins; otherwise the file version of the assembly holding
        ''' the interface class is used, and with neither the result is an empty string.
        ''' </summary>
        Public ReadOnly Property Version As String
            Get
                If Not String.IsNullOrEmpty(FVersion) Then
                    Return FVersion
                ElseIf FInterfaceClass IsNot Nothing Then
                    Dim FileVersionInfo As System.Diagnostics.FileVersionInfo = _
                        System.Diagnostics.FileVersionInfo.GetVersionInfo(FInterfaceClass.Assembly.Location)
                    Return FileVersionInfo.FileVersion
                Else
                    Return ""
                End If
            End Get
        End Property
        Private FVersion As String

        Public ReadOnly Property TreeViewSettings As TreeViewSettings
            Get
                Return FTreeViewSettings
            End Get
        End Property
        Private FTreeViewSettings As TreeViewSettings

        Public ReadOnly Property ToolPanelSettings As ToolPanelSettings
            Get
                Return FToolPanelSettings
            End Get
        End Property
        Private FToolPanelSettings As ToolPanelSettings


        Public ReadOnly Property CardsSettings As CardsSettings
            Get
                Return FCardsSettings
            End Get
        End Property
        ''' <summary>
        ''' Set only for the default document; extension cards go to the shared card container, so
        ''' this is Nothing on an extension.
        ''' </summary>
        Private FCardsSettings As CardsSettings

        Public ReadOnly Property AvailableObjectsSettings As AvailableObjectsSettings
            Get
                Return FAvailableObjectsSettings
            End Get
        End Property
        Private FAvailableObjectsSettings As AvailableObjectsSettings = Nothing

        Public ReadOnly Property SideBarSettings As SideBarSettings
            Get
                Return FSideBarSettings
            End Get
        End Property
        Private FSideBarSettings As SideBarSettings

        Public ReadOnly Property TitleBarSettings As TitleBarSettings
            Get
                Return FTitleBarSettings
            End Get
        End Property
        Private FTitleBarSettings As TitleBarSettings

        Public ReadOnly Property ContextMenusSettings As ContextMenusSettings
            Get
                Return FContextMenusSettings
            End Get
        End Property
        Private FContextMenusSettings As ContextMenusSettings

        Public ReadOnly Property ListActionsSettings As ListActionsSettings
            Get
                Return FListActionsSettings
            End Get
        End Property
        Private FListActionsSettings As ListActionsSettings

        ''' <summary>
        ''' Shared, not per extension: each loaded document wraps the previous value as its base, so
        ''' these grow in load order across the defaults and all extensions.
        ''' </summary>
        Public Shared ReadOnly Property ReportsSettings As ReportsSettings
            Get
                Return FReportsSettings
            End Get
        End Property
        Private Shared FReportsSettings As ReportsSettings

        Public Shared ReadOnly Property ReferencesSettings As ReferencesSettings
            Get
                Return FReferencesSettings
            End Get
        End Property
        Private Shared FReferencesSettings As ReferencesSettings

        Public Shared ReadOnly Property DialogsSettings As DialogsSettings
            Get
                Return FDialogsSettings
            End Get
        End Property
        Private Shared FDialogsSettings As DialogsSettings

        Public Shared ReadOnly Property FoldersSettings As FoldersSettings
            Get
                Return FFoldersSettings
            End Get
        End Property
        Private Shared FFoldersSettings As FoldersSettings

        Public ReadOnly Property RunTreeSettings As TreeViewSettings
            Get
                Return FRunTreeSettings
            End Get
        End Property
        Private FRunTreeSettings As TreeViewSettings

        Public ReadOnly Property FolderCoverSettings As FolderCoverSettingsCollection
            Get
                Return FFolderCoverSettings
            End Get
        End Property
        Private FFolderCoverSettings As FolderCoverSettingsCollection

        Public ReadOnly Property InterfaceClassType As Type
            Get
                Return FInterfaceClass
            End Get
        End Property
        Private FInterfaceClass As Type

        ''' <summary>
        ''' Created once through the parameterless constructor of the class attribute's type and
        ''' cached; it throws when that type was not found.
        ''' </summary>
        Public ReadOnly Property InterfaceInstance As Object
            Get
                If FInterfaceInstance Is Nothing Then
                    If FInterfaceClass Is Nothing Then
                        Throw New ArgumentNullException(L("INTERFACE_CLASS_NOT_FOUND"))
                    Else
                        FInterfaceInstance = Activator.CreateInstance(FInterfaceClass)
                    End If
                End If
                Return FInterfaceInstance
            End Get
        End Property
        Private FInterfaceInstance As Object

        ''' <summary>
        ''' Split on ";" from Authorization/Allow; "A;B" gives {"A","B"}, and a trailing ";" adds an
        ''' empty entry. Without the attribute the defaults are the language's all-users group and
        ''' ServiceUsers.
        ''' </summary>
        Public ReadOnly Property AllowGroups As String()
            Get
                Return FAllowGroups
            End Get
        End Property
        Private FAllowGroups As String()

        Public ReadOnly Property DenyGroups As String()
            Get
                Return FDenyGroups
            End Get
        End Property
        ''' <summary>
        ''' Never Nothing: an empty array when Authorization/Deny has no groups.
        ''' </summary>
        Private FDenyGroups As String()

        Public Shared ReadOnly Property Localization As XMLLocalizationSettings
            Get
                Return FLocalization
            End Get
        End Property
        ''' <summary>
        ''' Shared by all documents; each one registers its entries under its own name.
        ''' </summary>
        Private Shared FLocalization As New XMLLocalizationSettings

        ''' <summary>
        ''' The path is stored after Initialize, so Initialize cannot rely on FileName.
        ''' </summary>
        Private Shared Function CreateFromFile(FileName As String, Optional UseDefault As Boolean = True) As Extension
            Dim XMLDocument As XDocument
            Dim Result As New Extension
            XMLDocument = XDocument.Load(FileName)
            Result.Initialize(XMLDocument, UseDefault)
            Result.FFileName = FileName
            Return Result
        End Function

        Private Shared Function CreateFromString(XmlText As String, Optional UseDefault As Boolean = True) As Extension
            Dim XMLDocument As XDocument
            Dim Result As New Extension
            XMLDocument = XDocument.Parse(XmlText)
            Result.Initialize(XMLDocument, UseDefault)
            Result.FFileName = String.Empty
            Return Result
        End Function

        ''' <summary>
        ''' Wraps each typed ToolPanel in a Card with the same type, refcode and refview, so tool
        ''' panels can be looked up like cards. For example &lt;ToolPanel type="Reference"
        ''' refcode="R"/&gt; becomes &lt;Card type="Reference" refcode="R"&gt; with the panel
        ''' inside. Nodes without a type are skipped, and refview is copied only when refcode is
        ''' present.
        ''' </summary>
        Private Sub AddToolPanels(Nodes As IEnumerable(Of XElement), DefaultCardsSettings As CardsSettings)
            Dim ToolPanelNode As XElement
            Dim CardNode As XElement

            For Each ToolPanelNode In Nodes
                If ToolPanelNode.@type Is Nothing Then Continue For
                If ToolPanelNode.@refcode Is Nothing Then
                    CardNode = <Card type=<%= ToolPanelNode.@type %>></Card>
                ElseIf ToolPanelNode.@refview Is Nothing Then
                    CardNode = <Card type=<%= ToolPanelNode.@type %> refcode=<%= ToolPanelNode.@refcode %>></Card>
                Else
                    CardNode = <Card type=<%= ToolPanelNode.@type %> refcode=<%= ToolPanelNode.@refcode %> refview=<%= ToolPanelNode.@refview %>></Card>
                End If
                ' The tool panel already has a parent in the source document, so LINQ to XML adds
                ' a copy and leaves the source document unchanged.
                CardNode.Add(ToolPanelNode)
                FCommonCardsSettings.Add(Name, CardNode)
                If DefaultCardsSettings IsNot Nothing Then
                    DefaultCardsSettings.Add(New CardSettings(Nothing, CardNode))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Fills this instance from a document. With UseDefault each setting is built over the
        ''' matching default setting and the cards go to the shared container; without it the
        ''' document becomes the default, filling the static default tool panels, custom tabs and
        ''' folder cover collection.
        ''' </summary>
        Private Sub Initialize(Document As XDocument, UseDefault As Boolean)
            Dim GroupsString As String
            Dim DenysString As String
            Dim ClassName As String
            Dim CardNode As XElement
            Dim FolderCoverSettings As FolderCoverSettings

            FName = Document.Root.@name
            If String.IsNullOrEmpty(FName) Then FName = Guid.NewGuid.ToString
            FTitle = If(Document.Root.@title, String.Empty)
            FIcon = If(Document.Root.@icon, String.Empty)
            FJSFile = Document.Root.@jsfile
            FVersion = If(Document.Root.@version, String.Empty)
            ' Type.GetType is called without throwing and ignoring case, so an unknown class name
            ' leaves FInterfaceClass Nothing.
            ClassName = Document.Root.@<class>
            If ClassName IsNot Nothing Then FInterfaceClass = Type.GetType(ClassName, False, True)

            GroupsString = Document.Root.<Authorization>.<Allow>.@groups
            If Not String.IsNullOrEmpty(GroupsString) Then
                FAllowGroups = Split(GroupsString, ";")
            Else
                If API.Application.Language = ApplicationLanguage.en Then
                    FAllowGroups = {"ALL", "ServiceUsers"}
                ElseIf API.Application.Language = ApplicationLanguage.ru Then
                    FAllowGroups = {"ВСЕ", "ServiceUsers"}
                End If
            End If

            DenysString = Document.Root.<Authorization>.<Deny>.@groups
            If Not String.IsNullOrEmpty(DenysString) Then
                FDenyGroups = Split(DenysString, ";")
            Else
                FDenyGroups = New String() {}
            End If

            If UseDefault Then
                ' The object list panel is the first ToolPanel that has no type or has type
                ' "ObjectList".
                FToolPanelSettings = New ToolPanelSettings( _
                    DefaultSettings.ToolPanelSettings, _
                    Document.Root.<ToolPanels>.<ToolPanel>.FirstOrDefault(Function(Node) Node.@type Is Nothing OrElse Node.@type = "ObjectList"))
                FTreeViewSettings = New TreeViewSettings(DefaultSettings.TreeViewSettings, Document.Root.<TreeView>.FirstOrDefault, FToolPanelSettings)
                FRunTreeSettings = New TreeViewSettings(DefaultSettings.RunTreeSettings, Document.Root.<RunTree>.FirstOrDefault, FToolPanelSettings)
                For Each CardNode In Document.Root.<Cards>.<Card>
                    FCommonCardsSettings.Add(Name, CardNode)
                Next
                AddToolPanels(Document.Root.<ToolPanels>.<ToolPanel>, Nothing)

                FSideBarSettings = New SideBarSettings(DefaultSettings.SideBarSettings, Document.Root.<SideBar>.FirstOrDefault)
                FTitleBarSettings = New TitleBarSettings(DefaultSettings.TitleBarSettings, Document.Root.<TitleBar>.FirstOrDefault)
                FAvailableObjectsSettings = New AvailableObjectsSettings(DefaultSettings.AvailableObjectsSettings, Document.Root.<AvailableObjects>.FirstOrDefault)
                FContextMenusSettings = New ContextMenusSettings(DefaultSettings.ContextMenusSettings, Document.Root.<ContextMenus>.FirstOrDefault)
                FListActionsSettings = New ListActionsSettings(DefaultSettings.ListActionsSettings, Document.Root.<ListActions>.FirstOrDefault)
                ' Built without a base; a cover whose name is already in the shared collection is
                ' not added to it, so the default document's covers and the earliest loaded
                ' extension's covers take precedence.
                FFolderCoverSettings = New FolderCoverSettingsCollection(Nothing, Document.Root.<FolderCovers>.FirstOrDefault)
                For Each FolderCoverSettings In FFolderCoverSettings.Values
                    If Not FCommonFolderCoverSettings.Contains(FolderCoverSettings.Name) Then
                        FCommonFolderCoverSettings.Add(FolderCoverSettings)
                    End If
                Next

            Else
                ' Every ToolPanel is stored by key for later lookup, not just the object list
                ' panel used below.
                LoadDefaultToolPanelSettings(Document.Root.<ToolPanels>.<ToolPanel>)
                FDefaultCustomTabsNodes = Document.Root.<CustomTabs>.<Tab>

                FToolPanelSettings = New ToolPanelSettings(Nothing, _
                    Document.Root.<ToolPanels>.<ToolPanel>.FirstOrDefault(Function(Node) Node.@type Is Nothing OrElse Node.@type = "ObjectList"))
                FTreeViewSettings = New TreeViewSettings(Nothing, Document.Root.<TreeView>.FirstOrDefault, FToolPanelSettings)
                FRunTreeSettings = New TreeViewSettings(Nothing, Document.Root.<RunTree>.FirstOrDefault, FToolPanelSettings)
                FCardsSettings = New CardsSettings(Nothing, Document.Root.<Cards>.FirstOrDefault)
                AddToolPanels(Document.Root.<ToolPanels>.<ToolPanel>, FCardsSettings)

                ' Cards from the embedded cards resource are appended after the document's own
                ' cards and its tool panel cards.
                For Each CardNode In XElement.Parse(My.Resources.cards).<Card>
                    FCardsSettings.Add(New CardSettings(Nothing, CardNode))
                Next

                FSideBarSettings = New SideBarSettings(Nothing, Document.Root.<SideBar>.FirstOrDefault)
                FTitleBarSettings = New TitleBarSettings(Nothing, Document.Root.<TitleBar>.FirstOrDefault)
                FAvailableObjectsSettings = New AvailableObjectsSettings(Nothing, Document.Root.<AvailableObjects>.FirstOrDefault)
                FContextMenusSettings = New ContextMenusSettings(Nothing, Document.Root.<ContextMenus>.FirstOrDefault)
                FListActionsSettings = New ListActionsSettings(Nothing, Document.Root.<ListActions>.FirstOrDefault)
                ' The default document owns the shared folder cover collection, built over the
                ' covers already loaded, so reloading the defaults keeps the extensions' covers. Its
                ' own FolderCoverSettings is the same object, so covers added by extensions also
                ' appear there.
                FCommonFolderCoverSettings = New FolderCoverSettingsCollection(FCommonFolderCoverSettings, Document.Root.<FolderCovers>.FirstOrDefault)
                FFolderCoverSettings = FCommonFolderCoverSettings
            End If

            ' Each document's sections are layered over what earlier documents produced, as the
            ' shared properties describe.
            FReportsSettings = New ReportsSettings(FReportsSettings, Document.Root.<Reports>.FirstOrDefault)
            FReferencesSettings = New ReferencesSettings(FReferencesSettings, Document.Root.<References>.FirstOrDefault)
            FDialogsSettings = New DialogsSettings(FDialogsSettings, Document.Root.<Dialogs>.FirstOrDefault)
            FFoldersSettings = New FoldersSettings(FFoldersSettings, Document.Root.<Folders>.FirstOrDefault)

            ' Registers this document's localization under its name with the current language
            ' folder.
            FLocalization.Add(FName, ExtensionDir, FName)
        End Sub

        ''' <summary>
        ''' Keys each panel by type, or for reference panels by type and refcode plus refview when
        ''' present: type "Reference", refcode "R1", refview "V" gives "Reference_R1_V". A panel
        ''' without a type gets the key "", and a later panel with the same key replaces an earlier
        ''' one.
        ''' </summary>
        Private Sub LoadDefaultToolPanelSettings(NodeList As IEnumerable(Of XElement))
            Dim KeyValue As String
            Dim ToolPanelNode As XElement

            For Each ToolPanelNode In NodeList
                KeyValue = If(ToolPanelNode.@type, "")
                If KeyValue = "Reference" AndAlso ToolPanelNode.@refcode IsNot Nothing Then
                    If ToolPanelNode.@refview Is Nothing Then
                        KeyValue = String.Format("{0}_{1}", KeyValue, ToolPanelNode.@refcode)
                    Else
                        KeyValue = String.Format("{0}_{1}_{2}", KeyValue, ToolPanelNode.@refcode, ToolPanelNode.@refview)
                    End If
                End If
                FDefaultToolPanelSettings(KeyValue) = New ToolPanelSettings(Nothing, ToolPanelNode)
            Next
        End Sub

        ''' <summary>
        ''' Looks up a public method by name on the interface instance's type and invokes it;
        ''' overloaded names raise AmbiguousMatchException from GetMethod.
        ''' </summary>
        Public Function InvokeMethod(MethodName As String, ParamArray Params As Object()) As Object
            Return InterfaceInstance.GetType.GetMethod(MethodName).Invoke(InterfaceInstance, Params)
        End Function

        ''' <summary>
        ''' Returns Nothing when the interface type has no public method of that name.
        ''' </summary>
        Public Function GetMethod(MethodName As String) As MethodInfo
            Return InterfaceInstance.GetType.GetMethod(MethodName)
        End Function

        ''' <summary>
        ''' Searches the cards of all loaded documents, not just those of one extension.
        ''' </summary>
        Friend Shared Function SelectCard(Key As CardContainerKey) As CardSettings
            Return FCommonCardsSettings.Get(Key)
        End Function

        ''' <summary>
        ''' Looks the key up in this extension's own localization entries.
        ''' </summary>
        Public Function GetLocalizationString(Key As String, Optional Culture As System.Globalization.CultureInfo = Nothing) As String
            Return FLocalization.GetLocalizationString(Name, Key, Culture)
        End Function
    End Class


    Public Class FolderCoverSettings
        Inherits SettingsItem

        Public ReadOnly Property URL As String
            Get
                Return FURL
            End Get
        End Property
        Private FURL As String

        Public ReadOnly Property IsInline As Boolean
            Get
                Return Not System.Uri.IsWellFormedUriString(FURL, UriKind.Absolute)
            End Get
        End Property

        Public ReadOnly Property IsEnabled As Boolean
            Get
                Return FIsEnabled
            End Get
        End Property
        ''' <summary>
        ''' Defaults to True for covers built from a URL; covers read from XML take their value from
        ''' the isenabled attribute.
        ''' </summary>
        Private FIsEnabled As Boolean = True

        Friend Sub New(Node As XElement)
            MyBase.New(Node)
            FURL = Node.@url
            FIsEnabled = IsAttributeTrue(Node.@isenabled)
        End Sub

        Public Sub New(URL As String)
            MyBase.New(Nothing)
            FURL = URL
        End Sub
    End Class

    ''' <summary>
    ''' Reads the FolderCover child elements of the given node and layers them over the base
    ''' collection.
    ''' </summary>
    Public Class FolderCoverSettingsCollection
        Inherits SettingsCollection(Of FolderCoverSettings)

        Friend Sub New(BaseSettings As FolderCoverSettingsCollection, Node As XElement)
            MyBase.New(BaseSettings, Node, "FolderCover")
        End Sub
    End Class

    Public Class FolderFilterExpressionSettings
        Inherits SettingsItem

        Public ReadOnly Property ContentType As Folder.FolderContentType
            Get
                Return FContentType
            End Get
        End Property
        Private FContentType As Folder.FolderContentType

        Public ReadOnly Property ExpressionValue As String
            Get
                Return FExpressionValue
            End Get
        End Property
        Private FExpressionValue As String

        Friend Sub New(Node As XElement)
            MyBase.New(Node)
            ' Parsed ignoring case; a missing or unknown contenttype attribute makes Enum.Parse
            ' throw, so the element cannot be read.
            FContentType = [Enum].Parse(GetType(Folder.FolderContentType), Node.@contenttype, True)
            ' Takes the element's whole text content as the expression.
            FExpressionValue = Node.Value
        End Sub
    End Class
End Namespace
