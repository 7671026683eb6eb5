' Builds read-only settings objects from XML elements. Each collection starts from a base
' collection's items and then applies the element's child directives in document order: clear,
' add-or-replace an item, or remove. SettingsItem keeps every attribute of its element and takes
' its name from id, name, type or a new GUID. SettingsCollection creates each child through an
' overridable factory, which tool groups, tool panels and tree views override to build their own
' item types. Tool panels can also layer on a named default panel, and tree nodes may carry their
' own tool panel built over a shared base panel. XMLLocalizationSettings loads per-culture
' localization XML files, answers string lookups with a DefaultSettings fallback, and writes
' per-culture JavaScript files whose paths it caches until the next Add.
Namespace Settings

  ''' <summary>
  ''' Holds one XML element's attributes by local name, plus a name and type taken from them.
  ''' Collections key items by Name, so two elements that resolve to the same name replace each
  ''' other.
  ''' </summary>
  Public Class SettingsItem
    Protected FName As String
    Protected FType As String
    Private FAttributes As Dictionary(Of String, String)

    Public ReadOnly Property Name As String
      Get
        Name = FName
      End Get
    End Property

    Public ReadOnly Property Type As String
      Get
        Type = FType
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an attribute the element did not have, rather than throwing.
    ''' </summary>
    Default Public ReadOnly Property AttributeByName(ByVal Name As String) As String
      Get
        Dim Res As String = Nothing
        FAttributes.TryGetValue(Name, Res)
        Return Res
      End Get
    End Property

    Public ReadOnly Property Attributes As Dictionary(Of String, String)
      Get
        Attributes = FAttributes
      End Get
    End Property

    ''' <summary>
    ''' With a Nothing node the item keeps an empty attribute map and a Nothing name and type. The
    ''' name is the first present of id, name and type; an element with none of them gets a fresh
    ''' GUID, so no later remove can target it.
    ''' </summary>
    Friend Sub New(ByVal Node As XElement)
      FAttributes = New Dictionary(Of String, String)
      If Node Is Nothing Then Return
      FName = If(If(Node.@id, If(Node.@name, Node.@type)), Guid.NewGuid.ToString)
      FType = Node.@type
      For Each Attr In Node.Attributes
        FAttributes(Attr.Name.LocalName) = Attr.Value
      Next
    End Sub

    ''' <summary>
    ''' Same as the other constructor, except that when DoNotUseTypeAsName is True the type
    ''' attribute is skipped, so an element with only a type still gets a GUID name.
    ''' </summary>
    Friend Sub New(ByVal Node As XElement, ByVal DoNotUseTypeAsName As Boolean)
      FAttributes = New Dictionary(Of String, String)
      If Node Is Nothing Then Return
      If DoNotUseTypeAsName Then
        FName = If(If(Node.@id, Node.@name), Guid.NewGuid.ToString)
      Else
        FName = If(If(Node.@id, If(Node.@name, Node.@type)), Guid.NewGuid.ToString)
      End If
      FType = Node.@type
      For Each Attr In Node.Attributes()
        FAttributes(Attr.Name.LocalName) = Attr.Value
      Next
    End Sub

    ''' <summary>
    ''' Case-insensitive match against "true"; an absent or empty value, or any other value such as
    ''' "yes" or "1", counts as False.
    ''' </summary>
    Friend Function IsAttributeTrue(ByVal AttrValue As String) As Boolean
      IsAttributeTrue = Not String.IsNullOrEmpty(AttrValue) AndAlso AttrValue.ToLower = Boolean.TrueString.ToLower
    End Function

    ''' <summary>
    ''' The opposite default: only a case-insensitive "false" gives False, so an absent attribute or
    ''' "no" gives True.
    ''' </summary>
    Friend Function IsAttributeEmptyOrNotFalse(ByVal AttrValue As String) As Boolean
      IsAttributeEmptyOrNotFalse = String.IsNullOrEmpty(AttrValue) OrElse AttrValue.ToLower <> Boolean.FalseString.ToLower
    End Function
  End Class

  ''' <summary>
  ''' Ordered, name-keyed collection of settings items built from one XML element; the element's own
  ''' attributes are read by the SettingsItem base, and its children by UnionSettings.
  ''' </summary>
  Public Class SettingsCollection(Of CollectionItem As SettingsItem)
    Inherits SettingsItem

    ''' <summary>
    ''' Extra argument kept for CreateItem overrides; it is stored before any item is created, so
    ''' overrides can read it during construction.
    ''' </summary>
    Protected FCreateItemParam As Object
    Protected FItems As IDictionary(Of String, CollectionItem)

    Friend Sub New(ByVal BaseCollection As SettingsCollection(Of CollectionItem), ByVal Node As XElement, ByVal ItemTagName As String, Optional ByVal CreateItemParam As Object = Nothing)
      MyBase.New(Node)
      UnionSettings(BaseCollection, Node, ItemTagName, CreateItemParam)
    End Sub

    ''' <summary>
    ''' Rebuilds FItems from scratch: it starts from the base collection's entries without changing
    ''' the base, then walks the node's children in order, matching tags case-insensitively.
    ''' Example: base A,B with children &lt;remove id="A"/&gt;, &lt;ToolItem id="C"/&gt; gives
    ''' entries B and C; a leading &lt;clear/&gt; instead gives only C. Calling it again discards
    ''' whatever an earlier call built.
    ''' </summary>
    Protected Sub UnionSettings(ByVal BaseCollection As SettingsCollection(Of CollectionItem), ByVal Node As XElement, ByVal ItemTagName As String, Optional ByVal CreateItemParam As Object = Nothing)
      FCreateItemParam = CreateItemParam
      If BaseCollection IsNot Nothing Then
        FItems = New OrderedDictionary(Of String, CollectionItem)(BaseCollection.FItems)
      Else
        FItems = New OrderedDictionary(Of String, CollectionItem)()
      End If
      If Node Is Nothing Then Return
      Dim ItemName As String
      Dim BaseItem, NewItem As CollectionItem
      For Each El In Node.Elements()
        ' This key is used both to find the matching base item and by remove; it is Nothing when
        ' the child has no id, name or type.
        ItemName = If(El.@id, If(El.@name, El.@type))
        Select Case El.Name.LocalName.ToLower
          Case "clear"
            FItems.Clear()
          Case ItemTagName.ToLower
            BaseItem = Nothing
            ' The base item is looked up in the base collection, not in FItems, so it is still
            ' found after a clear or remove earlier in the same element.
            If BaseCollection IsNot Nothing AndAlso ItemName IsNot Nothing AndAlso BaseCollection.FItems.ContainsKey(ItemName) Then
              BaseItem = BaseCollection.FItems(ItemName)
            End If
            NewItem = CreateItem(BaseItem, El)
            If NewItem IsNot Nothing Then
              ' The item is stored under its own Name, which can differ from ItemName: tree items
              ' ignore type when naming, and items with no identifying attribute get a GUID.
              FItems(NewItem.Name) = NewItem
            End If
          Case "remove"
            FItems.Remove(ItemName)
          Case Else
            ' Unrecognised children go to a hook that the base class ignores.
            CreateUnknownItem(El)
        End Select
      Next
    End Sub

    ''' <summary>
    ''' Default factory by reflection. If the first constructor found on the item type takes one
    ''' parameter, it is given the node; otherwise it is given the base item and the node. Item
    ''' types therefore need a matching constructor, public or not.
    ''' </summary>
    Protected Overridable Function CreateItem(ByVal BaseItem As CollectionItem, ByVal Node As XElement) As CollectionItem
      Dim BindingFlags As Reflection.BindingFlags = Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
      Dim Param1() As Object = New Object() {Node}
      Dim Param2() As Object = New Object() {BaseItem, Node}
      If GetType(CollectionItem).GetConstructors(BindingFlags).First.GetParameters.Count = 1 Then
        Return CType(Activator.CreateInstance(GetType(CollectionItem), BindingFlags, Nothing, Param1, Threading.Thread.CurrentThread.CurrentCulture), CollectionItem)
      End If
      Return CType(Activator.CreateInstance(GetType(CollectionItem), BindingFlags, Nothing, Param2, Threading.Thread.CurrentThread.CurrentCulture), CollectionItem)
    End Function

    Protected Overridable Sub CreateUnknownItem(ByVal Node As XElement)
    End Sub

    Public Function Contains(ByVal Name As String) As Boolean
      Return FItems.ContainsKey(Name)
    End Function

    ''' <summary>
    ''' Indexes by the name each item was stored under in UnionSettings or Add.
    ''' </summary>
    Default Public ReadOnly Property ValueByName(ByVal Name As String) As CollectionItem
      Get
        Return FItems(Name)
      End Get
    End Property

    Public ReadOnly Property Values As ICollection(Of CollectionItem)
      Get
        Return FItems.Values
      End Get
    End Property

    ''' <summary>
    ''' Relies on FItems being the OrderedDictionary that UnionSettings assigns.
    ''' </summary>
    Public ReadOnly Property ValueByIndex(ByVal Index As Integer) As CollectionItem
      Get
        ValueByIndex = CType(FItems, OrderedDictionary(Of String, CollectionItem)).ItemByIndex(Index)
      End Get
    End Property

    ''' <summary>
    ''' Keyed by the item's Name. Add goes straight to the dictionary's Add, unlike UnionSettings,
    ''' which assigns by key and so replaces.
    ''' </summary>
    Public Sub Add(ByVal Value As CollectionItem)
      FItems.Add(Value.Name, Value)
    End Sub
  End Class

  ''' <summary>
  ''' Sidebar tool group; all parsing comes from ToolGroupSettings, with children tagged ToolItem.
  ''' </summary>
  Public Class SideBarSettings
    Inherits ToolGroupSettings

    Friend Sub New(ByVal BaseSettings As SideBarSettings, ByVal Node As XElement)
      MyBase.New(BaseSettings, Node)
    End Sub
  End Class

  ''' <summary>
  ''' Same as SideBarSettings, but typed so that a title bar only layers over another title bar's
  ''' settings.
  ''' </summary>
  Public Class TitleBarSettings
    Inherits ToolGroupSettings

    Friend Sub New(ByVal BaseSettings As TitleBarSettings, ByVal Node As XElement)
      MyBase.New(BaseSettings, Node)
    End Sub
  End Class

  ''' <summary>
  ''' One tool button read from the attributes of its element; every field is set once in the
  ''' constructor and exposed read-only.
  ''' </summary>
  Public Class ToolItemSettings
    Inherits SettingsItem

    Protected FIcon As String
    Protected FSmallIcon As String
    Protected FOnInit As String
    Protected FJSAction As String
    Protected FToolTip As String
    Protected FSearchResultText As String
    Protected FText As String
    Protected FTextForMobile As String
    Protected FGroupForMobile As String
    Protected FCssClassForMobile As String
    Protected FHidden As Boolean
    Protected FDisabled As Boolean
    Protected FSmall As Boolean
    Private FSelectionNumbers As Boolean
    Private FShowArrow As Boolean
    Private FPosition As Integer

    Public ReadOnly Property Icon As String
      Get
        Icon = FIcon
      End Get
    End Property

    Public ReadOnly Property SmallIcon As String
      Get
        SmallIcon = FSmallIcon
      End Get
    End Property

    Public ReadOnly Property OnInit As String
      Get
        OnInit = FOnInit
      End Get
    End Property

    Public ReadOnly Property JSAction As String
      Get
        JSAction = FJSAction
      End Get
    End Property

    Public ReadOnly Property ToolTip As String
      Get
        ToolTip = FToolTip
      End Get
    End Property

    Public ReadOnly Property SearchResultText As String
      Get
        SearchResultText = FSearchResultText
      End Get
    End Property

    Public ReadOnly Property Text As String
      Get
        Text = FText
      End Get
    End Property

    Public ReadOnly Property TextForMobile As String
      Get
        TextForMobile = FTextForMobile
      End Get
    End Property

    Public ReadOnly Property GroupForMobile As String
      Get
        GroupForMobile = FGroupForMobile
      End Get
    End Property

    Public ReadOnly Property CssClassForMobile As String
      Get
        CssClassForMobile = FCssClassForMobile
      End Get
    End Property

    Public ReadOnly Property Hidden As Boolean
      Get
        Hidden = FHidden
      End Get
    End Property

    Public ReadOnly Property Disabled As Boolean
      Get
        Disabled = FDisabled
      End Get
    End Property

    Public ReadOnly Property Small As Boolean
      Get
        Small = FSmall
      End Get
    End Property

    Public ReadOnly Property SelectionNumbers As Boolean
      Get
        SelectionNumbers = FSelectionNumbers
      End Get
    End Property

    Public ReadOnly Property ShowArrow As Boolean
      Get
        ShowArrow = FShowArrow
      End Get
    End Property

    Public ReadOnly Property Position As Integer
      Get
        Position = FPosition
      End Get
    End Property

    ''' <summary>
    ''' Requires a non-Nothing node, since attributes are read from it directly. Flags use
    ''' IsAttributeTrue, so they default to False.
    ''' </summary>
    Friend Sub New(ByVal Node As XElement)
      MyBase.New(Node)
      FDisabled = False
      FIcon = Node.@icon
      FJSAction = Node.@jsaction
      FOnInit = Node.@oninit
      FToolTip = Node.@tooltip
      FText = Node.@text
      FTextForMobile = Node.@textformobile
      FGroupForMobile = Node.@groupformobile
      FCssClassForMobile = Node.@cssclassformobile
      FHidden = IsAttributeTrue(Node.@hidden)
      FSelectionNumbers = IsAttributeTrue(Node.@selectionnumbers)
      ' Falls back to the tooltip only when the attribute is absent; an empty searchresulttext
      ' stays empty.
      FSearchResultText = IIf(Node.@searchresulttext IsNot Nothing, Node.@searchresulttext, FToolTip)
      FSmall = IsAttributeTrue(Node.@small)
      FSmallIcon = Node.@smallicon
      FDisabled = IsAttributeTrue(Node.@disabled)
      FShowArrow = IsAttributeTrue(Node.@showarrow)
      ' A missing or non-integer position becomes 1000000; position="abc" and no attribute both
      ' give 1000000. In an ascending order by Position, such tools therefore come after
      ' explicitly numbered ones below that value.
      If Not Integer.TryParse(Node.@position, FPosition) Then
        FPosition = 1000000
      End If
    End Sub
  End Class

  ''' <summary>
  ''' Tool group: a collection of ToolItem children plus display attributes of the group element.
  ''' </summary>
  Public Class ToolGroupSettings
    Inherits SettingsCollection(Of ToolItemSettings)

    Private FCssClass As String

    Protected FPriority As Integer
    Protected FMinimizedGroupIcon As String
    Protected FBottomBorder As Boolean
    Protected FBottomBorderColor As String

    Public ReadOnly Property CssClass As String
      Get
        CssClass = FCssClass
      End Get
    End Property

    Public ReadOnly Property Priority As Integer
      Get
        Priority = FPriority
      End Get
    End Property

    Public ReadOnly Property MinimizedGroupIcon As String
      Get
        MinimizedGroupIcon = FMinimizedGroupIcon
      End Get
    End Property

    Public Property BottomBorder As Boolean
      Get
        BottomBorder = FBottomBorder
      End Get
      Set(ByVal value As Boolean)
        FBottomBorder = value
      End Set
    End Property

    Public Property BottomBorderColor As String
      Get
        BottomBorderColor = FBottomBorderColor
      End Get
      Set(ByVal value As String)
        FBottomBorderColor = value
      End Set
    End Property

    ''' <summary>
    ''' MyBase.New runs UnionSettings first, so the items exist before these group attributes are
    ''' read. Without a node, priority is -1 and the border color is empty; with a node but no
    ''' bottombordercolor attribute, the color becomes Nothing.
    ''' </summary>
    Friend Sub New(ByVal BaseCollection As ToolGroupSettings, ByVal Node As XElement)
      MyBase.New(BaseCollection, Node, "ToolItem")
      FPriority = -1
      FMinimizedGroupIcon = Nothing
      FBottomBorder = False
      FBottomBorderColor = ""
      If Node IsNot Nothing Then
        FCssClass = Node.@cssclass
        If Node.@icon IsNot Nothing Then FMinimizedGroupIcon = Node.@icon
        ' TryParse writes 0 on failure, so the -1 default is restored explicitly.
        If Not Integer.TryParse(Node.@priority, FPriority) Then FPriority = -1
        FBottomBorder = IsAttributeTrue(Node.@bottomborder)
        FBottomBorderColor = Node.@bottombordercolor
      End If
    End Sub

    ''' <summary>
    ''' An item with type="search" (any case) is built as a SearchSettings from the base item and
    ''' node. Every other item goes through the reflection factory, which for ToolItemSettings picks
    ''' its one-parameter constructor, so the base item is not passed on.
    ''' </summary>
    Protected Overrides Function CreateItem(ByVal BaseItem As ToolItemSettings, ByVal Node As XElement) As ToolItemSettings
      If Node.@type IsNot Nothing AndAlso Node.@type.ToLower = "search" Then Return New SearchSettings(BaseItem, Node)
      Return MyBase.CreateItem(BaseItem, Node)
    End Function
  End Class

  ''' <summary>
  ''' Tool panel: a collection of ToolGroup children, each built as a ToolGroupSettings.
  ''' </summary>
  Public Class ToolPanelSettings
    Inherits SettingsCollection(Of ToolGroupSettings)

    Private FInheritedToolPanelName As String

    Public ReadOnly Property InheritedToolPanelName As String
      Get
        InheritedToolPanelName = FInheritedToolPanelName
      End Get
    End Property

    ''' <summary>
    ''' The get attribute names a default panel in Extension.DefaultToolPanelSettings; without it
    ''' the lookup key is "". When the name is found, UnionSettings runs again with that panel as
    ''' the base, replacing the items built from BaseSettings. Example: get="Orders" with a default
    ''' Orders panel gives Orders' groups merged with this element's children.
    ''' </summary>
    Friend Sub New(ByVal BaseSettings As ToolPanelSettings, ByVal Node As XElement)
      MyBase.New(BaseSettings, Node, "ToolGroup")
      If Node IsNot Nothing Then
        FInheritedToolPanelName = If(Node.@<get>, "")
        If Extension.DefaultToolPanelSettings.ContainsKey(FInheritedToolPanelName) Then UnionSettings(Extension.DefaultToolPanelSettings(FInheritedToolPanelName), Node, "ToolGroup")
      End If
    End Sub

    ''' <summary>
    ''' Each group is built over the base panel's group of the same name, so a group element only
    ''' needs to list its changes.
    ''' </summary>
    Protected Overrides Function CreateItem(ByVal BaseItem As ToolGroupSettings, ByVal Node As XElement) As ToolGroupSettings
      Return New ToolGroupSettings(BaseItem, Node)
    End Function
  End Class

  ''' <summary>
  ''' One tree node read from its element. It is named only by id or name (or a GUID), so two nodes
  ''' of the same type do not replace each other in the collection.
  ''' </summary>
  Public Class TreeViewItem
    Inherits SettingsItem

    Private FNodeType As String
    Private FRefCode As String
    Private FRefView As String
    Private FJSAction As String
    Private FCustomFolderID As Integer
    Private FCaption As String
    Private FUseCurrentPeriod As Boolean
    Private FFilter As String
    Private FFolderID As Integer
    Private FToolPanel As ToolPanelSettings

    Public ReadOnly Property NodeType As String
      Get
        NodeType = FNodeType
      End Get
    End Property

    Public ReadOnly Property RefCode As String
      Get
        RefCode = FRefCode
      End Get
    End Property

    Public ReadOnly Property RefView As String
      Get
        RefView = FRefView
      End Get
    End Property

    Public ReadOnly Property JSAction As String
      Get
        JSAction = FJSAction
      End Get
    End Property

    Public ReadOnly Property CustomFolderID As Integer
      Get
        CustomFolderID = FCustomFolderID
      End Get
    End Property

    Public ReadOnly Property Caption As String
      Get
        Caption = FCaption
      End Get
    End Property

    Public ReadOnly Property UseCurrentPeriod As Boolean
      Get
        UseCurrentPeriod = FUseCurrentPeriod
      End Get
    End Property

    Public ReadOnly Property Filter As String
      Get
        Filter = FFilter
      End Get
    End Property

    Public ReadOnly Property FolderID As Integer
      Get
        FolderID = FFolderID
      End Get
    End Property

    Public ReadOnly Property ToolPanel As ToolPanelSettings
      Get
        ToolPanel = FToolPanel
      End Get
    End Property

    ''' <summary>
    ''' FNodeType is foldertype or, failing that, type, in lower case.
    ''' </summary>
    Friend Sub New(ByVal BaseItem As TreeViewItem, ByVal Node As XElement, ByVal BaseToolPanel As ToolPanelSettings)
      MyBase.New(Node, True)
      FFolderID = -1
      FNodeType = If(Node.@foldertype, Node.@type)
      If FNodeType IsNot Nothing Then FNodeType = FNodeType.ToLower
      FRefCode = Node.@refcode
      FRefView = Node.@view
      FJSAction = Node.@jsaction
      ' On a missing or bad value TryParse leaves 0, whereas FolderID is reset to -1 below.
      Integer.TryParse(Node.@customfolderid, FCustomFolderID)
      FCaption = Node.@caption
      FUseCurrentPeriod = IsAttributeTrue(Node.@usecurrentperiod)
      FFilter = Node.@filter
      If Not Integer.TryParse(Node.@folderid, FFolderID) Then FFolderID = -1
      ' Example: filter="Status='Open'" becomes Status="Open".
      If FFilter IsNot Nothing Then FFilter = FFilter.Replace("'"c, """"c) 'replace all single qoutes to db qoutes
      ' Only the first ToolPanel child is used; it is layered over BaseToolPanel, the panel shared
      ' by the whole tree view.
      Dim ToolPanel = Node.<ToolPanel>.FirstOrDefault
      If ToolPanel IsNot Nothing Then
        FToolPanel = New ToolPanelSettings(BaseToolPanel, ToolPanel)
      Else
        FToolPanel = Nothing
      End If
    End Sub
  End Class

  ''' <summary>
  ''' Tree view collection of TreeNode children. BaseToolPanel travels as the CreateItem parameter
  ''' so that each node's own tool panel can build on it.
  ''' </summary>
  Public Class TreeViewSettings
    Inherits SettingsCollection(Of TreeViewItem)

    Friend Sub New(ByVal BaseSettings As TreeViewSettings, ByVal Node As XElement, ByVal BaseToolPanel As ToolPanelSettings)
      MyBase.New(BaseSettings, Node, "TreeNode", BaseToolPanel)
    End Sub

    Protected Overrides Function CreateItem(ByVal BaseItem As TreeViewItem, ByVal Node As XElement) As TreeViewItem
      ' UnionSettings sets FCreateItemParam before its loop, so it already holds BaseToolPanel
      ' while items are built.
      Return New TreeViewItem(BaseItem, Node, DirectCast(FCreateItemParam, ToolPanelSettings))
    End Function
  End Class

  ''' <summary>
  ''' Localization strings per culture and per extension, loaded from XML files, plus generated
  ''' JavaScript copies of each culture's strings.
  ''' </summary>
  Public Class XMLLocalizationSettings

    ''' <summary>
    ''' Per-culture store mapping an extension name to a map of upper-cased keys to text.
    ''' </summary>
    Private Class LocalizationDictionary
      Public Items As New Dictionary(Of String, Dictionary(Of String, String))
    End Class

    ''' <summary>
    ''' Keyed by upper-case culture code, with "" for files that have no culture part.
    ''' </summary>
    Private FLocalization As Dictionary(Of String, LocalizationDictionary)
    ''' <summary>
    ''' Maps a culture code to the written JS file path, or to Nothing after a failed write; Add
    ''' clears it.
    ''' </summary>
    Private FLocalizationJSFileNames As System.Collections.Concurrent.ConcurrentDictionary(Of String, String)

    Public Sub New()
      FLocalization = New Dictionary(Of String, LocalizationDictionary)()
      FLocalizationJSFileNames = New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)
    End Sub

    ''' <summary>
    ''' Loads every file in Path named Name.localization.*; the regex takes the text between
    ''' "localization." and the trailing xml as the culture. Example: Orders.localization.de-DE.xml
    ''' gives de-DE, Orders.localization.xml gives "", and a .txt file is skipped. The JS cache is
    ''' cleared afterwards so that the next request rewrites the files with the new strings.
    ''' </summary>
    Public Sub Add(ByVal Name As String, ByVal Path As String, ByVal ExtensionName As String)
      If String.IsNullOrEmpty(Name) Then Return
      Dim PathPattern As String = String.Format("{0}.localization.*", Name)
      For Each XmlFileName In IO.Directory.GetFiles(Path, PathPattern)
        Dim Match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(XmlFileName, "localization\.(.*?)\.?xml$")
        If Match.Success Then
          Dim Culture As String = Match.Groups(1).Value
          ReadLocalizationFile(XmlFileName, Culture, ExtensionName)
        End If
      Next
      FLocalizationJSFileNames.Clear()
    End Sub

    ''' <summary>
    ''' Replaces, rather than merges, any strings loaded earlier for this culture and extension;
    ''' within one file, a repeated key keeps its last value.
    ''' </summary>
    Private Sub ReadLocalizationFile(ByVal FileName As String, ByVal CultureCode As String, ByVal ExtensionName As String)
      CultureCode = CultureCode.ToUpper
      Dim XDoc As XDocument = XDocument.Load(FileName)
      Dim LocalizationDict As New Dictionary(Of String, String)()
      For Each El In XDoc.Root.Elements()
        LocalizationDict(El.@key.ToUpper) = El.Value
      Next
      If Not FLocalization.ContainsKey(CultureCode) Then FLocalization.Add(CultureCode, New LocalizationDictionary())
      FLocalization(CultureCode).Items(ExtensionName) = LocalizationDict
    End Sub

    Public Function GetLocalizationJSFileName(Optional ByVal Culture As Globalization.CultureInfo = Nothing) As String
      If Culture Is Nothing Then
        Culture = Threading.Thread.CurrentThread.CurrentCulture
      End If
      Dim CultureName As String = GetExistingCultureName(Culture)
      If CultureName Is Nothing Then
        Return Nothing
      End If

      ' Checked outside the lock so cached cultures skip locking; a thread that waited on the lock
      ' writes the file again. The name is returned as read or written here, so a cache that Add
      ' clears meanwhile can't make it fail.
      Dim JSFileName As String = Nothing
      If Not FLocalizationJSFileNames.TryGetValue(CultureName, JSFileName) Then
        SyncLock FLocalizationJSFileNames
          ' Example: culture DE-DE gives /js/localization/localization.de-de.js, and the neutral
          ' culture "" gives /js/localization/localization.js.
          JSFileName = "/js/localization/localization" & If(CultureName <> "", ".", "") & CultureName.ToLower & ".js"
          If Not CreateLocalizationJSFile(JSFileName, FLocalization(CultureName)) Then
            ' A failed write is cached as Nothing, so later calls return Nothing without retrying
            ' until Add clears the cache.
            JSFileName = Nothing
          End If
          FLocalizationJSFileNames(CultureName) = JSFileName
        End SyncLock
      End If
      Return JSFileName
    End Function

    ''' <summary>
    ''' Writes localization.update(...) with the JSON of every extension's strings for the culture.
    ''' Any exception, including one from a missing HttpContext or a bad path, becomes False.
    ''' </summary>
    Private Function CreateLocalizationJSFile(ByVal FileName As String, ByVal LocalizationDict As LocalizationDictionary) As Boolean
      Try
        Dim MPath As String = System.Web.HttpContext.Current.Server.MapPath(FileName)
        IO.File.WriteAllText(MPath, String.Format("localization.update({0});", Management.Utils.ToJSON(LocalizationDict.Items)))
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Fallback chain: full culture name, then the two-letter language, then the neutral "" entry.
    ''' Example: fr-CA with only FR loaded returns FR; with none of those loaded, it returns
    ''' Nothing.
    ''' </summary>
    Private Function GetExistingCultureName(ByVal Culture As Globalization.CultureInfo) As String
      If FLocalization.ContainsKey(Culture.Name.ToUpper) Then Return Culture.Name.ToUpper
      If FLocalization.ContainsKey(Culture.TwoLetterISOLanguageName.ToUpper) Then Return Culture.TwoLetterISOLanguageName.ToUpper
      If FLocalization.ContainsKey("") Then Return ""
      Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the key in upper case, first in the extension's map for the culture and then in
    ''' that culture's DefaultSettings map; it never falls back to another culture. The fallback
    ''' reads Items("DefaultSettings") directly, so it expects that entry to exist for the chosen
    ''' culture.
    ''' </summary>
    Public Function GetLocalizationString(ByVal ExtensionName As String, ByVal Key As String, Optional ByVal Culture As Globalization.CultureInfo = Nothing) As String
      If Culture Is Nothing Then
        Culture = Threading.Thread.CurrentThread.CurrentCulture
      End If
      If FLocalization.Count = 0 Then Return Nothing
      Dim CultureName As String = GetExistingCultureName(Culture)
      If CultureName Is Nothing Then Return Nothing
      Dim Res As String = Nothing
      If FLocalization(CultureName).Items.ContainsKey(ExtensionName) Then
        If Not FLocalization(CultureName).Items(ExtensionName).TryGetValue(Key.ToUpper, Res) AndAlso Not ExtensionName = "DefaultSettings" Then
          FLocalization(CultureName).Items("DefaultSettings").TryGetValue(Key.ToUpper, Res)
        End If
      Else
        FLocalization(CultureName).Items("DefaultSettings").TryGetValue(Key.ToUpper, Res)
      End If
      Return Res
    End Function
  End Class

End Namespace
