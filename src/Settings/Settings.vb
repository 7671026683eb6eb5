' Builds layered UI settings objects from XML elements, where each layer can start from a base
' settings object of the same kind. Card tabs take their attributes from the extension node first,
' then from a matching legacy tab node or a base tab. Their tool panel settings are chained from a
' base panel, through the legacy tab's panel, to the extension's panel. Context menus are gathered
' per menu and written out as a JavaScript file the first time the JSFile indexer is read. Dialogs
' keep their base's custom select requisites unless their own node has a CustomRequisites element.
Imports System.Web

Namespace Settings

    Public Class CardTabSettings
        Inherits SettingsItem
        Private FIcon As String
        Private FDFMName As String = ""
        Private FText As String
        Private FToolTip As String
        Private FJSAction As String
        Private FContent As New List(Of CardContentElement)
        Private FToolPanel As ToolPanelSettings
        Private FPriority As Integer
        ''' <summary>
        ''' Shared counter used for tabs that have no base tab, no legacy tab and no priority
        ''' attribute. Each such tab takes the current value and bumps it by one, so the first gets
        ''' 1000000000 and the next 1000000001. The SyncLock keeps concurrent constructors from
        ''' reading the same value.
        ''' </summary>
        Private Shared FPriorityDefault As Integer = 1000000000
        Private Shared FSyncLockObj As Object = New Object

        'относительный путь к иконке
        Public Property Icon As String
            Get
                Return FIcon
            End Get
            Set(value As String)
                FIcon = value
            End Set
        End Property

        'имя dfm формы
        Public Property DFMName As String
            Get
                Return FDFMName
            End Get
            Set(value As String)
                FDFMName = value
            End Set
        End Property

        'Текст
        Public Property Text As String
            Get
                Return FText
            End Get
            Set(value As String)
                FText = value
            End Set
        End Property

        'Всплывающая подсказка
        Public Property ToolTip As String
            Get
                Return FToolTip
            End Get
            Set(value As String)
                FToolTip = value
            End Set
        End Property

        'действие для обработки (переход по кнопке на вкладку)
        Public Property JSAction As String
            Get
                Return FJSAction
            End Get
            Set(value As String)
                FJSAction = value
            End Set
        End Property

        Public ReadOnly Property Content As List(Of CardContentElement)
            Get
                Return FContent
            End Get
        End Property

        Public ReadOnly Property ToolPanel As ToolPanelSettings
            Get
                Return FToolPanel
            End Get
        End Property

        Public ReadOnly Property Priority As Integer
            Get
                Return FPriority
            End Get
        End Property

        ''' <summary>
        ''' Fills a tab in one of two ways. If there is a base tab or a matching legacy tab,
        ''' attributes fall back to that source. Otherwise they come straight from the extension
        ''' node. After that, the tool panel is chained from BaseToolPanelSettings through any
        ''' ToolPanel elements found.
        ''' </summary>
        Friend Sub New(BaseToolPanelSettings As ToolPanelSettings, BaseItem As CardTabSettings, ExtensionXMLNode As XElement)
            MyBase.New(ExtensionXMLNode)

            Dim OldTabNode As XElement = Nothing
            If Extension.DefaultCustomTabsNodes IsNot Nothing Then
                ' A legacy node is matched by its id attribute if it has one, otherwise by name,
                ' otherwise by type, against this item's Name. For example, a node with id="X" and
                ' name="Main" is matched only by "X", even when Name is "Main".
                OldTabNode = Extension.DefaultCustomTabsNodes.FirstOrDefault(
                    Function(t) If(t.@id Is Nothing,
                                   If(t.@name Is Nothing,
                                      (t.@type IsNot Nothing) AndAlso (t.@type = Name),
                                      t.@name = Name),
                                   t.@id = Name))
            End If
            Dim HasOldTab = OldTabNode IsNot Nothing

            ' When a base tab and a legacy tab both exist, the legacy branch runs second. Every
            ' attribute it sets overwrites the base values, and its content list replaces the base
            ' content rather than adding to it.
            If (BaseItem IsNot Nothing) OrElse (HasOldTab) Then
                Dim CustomContent As List(Of CardContentElement) = Nothing
                If (BaseItem IsNot Nothing) Then
                    FIcon = If(ExtensionXMLNode.@icon, BaseItem.Icon)
                    FText = If(ExtensionXMLNode.@text, BaseItem.Text)
                    FToolTip = If(ExtensionXMLNode.@tooltip, BaseItem.ToolTip)
                    FJSAction = If(ExtensionXMLNode.@jsaction, BaseItem.JSAction)
                    FPriority = CInt(If(ExtensionXMLNode.@priority, BaseItem.FPriority))
                    ' Only the base list's elements are added to this tab's own FContent, so the
                    ' two tabs share elements but not the list. In this branch the extension
                    ' node's own child elements are never read as content.
                    CustomContent = BaseItem.Content
                End If
                If HasOldTab Then
                    FIcon = If(ExtensionXMLNode.@icon, OldTabNode.@icon)
                    FText = If(ExtensionXMLNode.@text, OldTabNode.@text)
                    FToolTip = If(ExtensionXMLNode.@tooltip, OldTabNode.@tooltip)
                    FJSAction = If(ExtensionXMLNode.@jsaction, OldTabNode.@jsaction)
                    FPriority = CInt(If(ExtensionXMLNode.@priority, OldTabNode.@priority))
                    CustomContent = New List(Of CardContentElement)
                    For Each _Content In OldTabNode.Elements
                        ' ToolPanel children are left out of content because the tool panel is
                        ' built separately below.
                        If _Content.Name.LocalName <> "ToolPanel" Then
                            CustomContent.Add(New CardContentElement(_Content))
                        End If
                    Next
                End If
                If CustomContent IsNot Nothing Then
                    FContent.AddRange(CustomContent)
                End If
            Else
                FIcon = ExtensionXMLNode.@icon
                FText = ExtensionXMLNode.@text
                FToolTip = ExtensionXMLNode.@tooltip
                FJSAction = ExtensionXMLNode.@jsaction
                SyncLock FSyncLockObj
                    FPriority = CInt(If(ExtensionXMLNode.@priority, FPriorityDefault))
                    FPriorityDefault += 1
                End SyncLock
                For Each _Content In ExtensionXMLNode.Elements
                    If _Content.Name.LocalName <> "ToolPanel" Then
                        FContent.Add(New CardContentElement(_Content))
                    End If
                Next
            End If

            ' The panel chain is BaseToolPanelSettings, then the legacy tab's ToolPanel, then the
            ' extension node's ToolPanel. Each step uses the previous one as its base.
            Dim CurrentBaseToolPanelSettings = BaseToolPanelSettings
            If HasOldTab Then
                Dim TPNode = OldTabNode.<ToolPanel>.FirstOrDefault
                If TPNode IsNot Nothing Then
                    CurrentBaseToolPanelSettings = New ToolPanelSettings(CurrentBaseToolPanelSettings, TPNode)
                End If
            End If
            Dim ToolPanelNode = ExtensionXMLNode.<ToolPanel>.FirstOrDefault

            ' With no ToolPanel element and no legacy tab, the panel is Nothing. This holds even
            ' when BaseToolPanelSettings or the base tab had one.
            If ToolPanelNode IsNot Nothing Then
                FToolPanel = New ToolPanelSettings(CurrentBaseToolPanelSettings, ToolPanelNode)
            ElseIf HasOldTab Then
                FToolPanel = CurrentBaseToolPanelSettings
            Else
                FToolPanel = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Sets only the name and the tool panel. Icon, text, content and priority keep their
        ''' defaults.
        ''' </summary>
        Public Sub New(BaseToolPanelSettings As ToolPanelSettings, BaseItem As CardTabSettings, Name As String)
            MyBase.New(Nothing)
            FName = Name
            FToolPanel = BaseToolPanelSettings
        End Sub

        ''' <summary>
        ''' Copies by reference, so the new tab shares the Content list and ToolPanel object with
        ''' Tab. FPriority is not copied and stays 0.
        ''' </summary>
        Public Sub New(Tab As CardTabSettings)
            MyBase.New(Nothing)
            FName = Tab.Name
            FType = Tab.Type
            FIcon = Tab.FIcon
            FText = Tab.FText
            FToolTip = Tab.FToolTip
            FJSAction = Tab.FJSAction
            FContent = Tab.FContent
            FToolPanel = Tab.FToolPanel
        End Sub
    End Class

    Public Class CardTabsSettings
        Inherits SettingsCollection(Of CardTabSettings)
        Private FShowDefaultTabs As Boolean
        Public ReadOnly Property ShowDefaultTabs As Boolean
            Get
                Return FShowDefaultTabs
            End Get
        End Property
        Friend Sub New(BaseToolPanelSettings As ToolPanelSettings, BaseSettings As CardTabsSettings, Node As XElement)
            MyBase.New(BaseSettings, Node, "Tab", BaseToolPanelSettings)
            ' Defaults to False when there is no node.
            FShowDefaultTabs = If(Node IsNot Nothing, IsAttributeTrue(Node.@showdefaulttabs), False)
        End Sub
        Public Sub New()
            MyBase.New(Nothing, Nothing, "Tab", Nothing)
        End Sub
        Protected Overrides Function CreateItem(BaseItem As CardTabSettings, Node As XElement) As CardTabSettings
            ' FCreateItemParam is cast to ToolPanelSettings. This matches the last argument this
            ' class passes to the base constructor, so every tab built here starts from the same
            ' base tool panel.
            Return New CardTabSettings(DirectCast(FCreateItemParam, ToolPanelSettings), BaseItem, Node)
        End Function
    End Class

    Public Class MenuItemSettings
        Inherits SettingsItem

        Friend Sub New(Node As XElement)
            MyBase.New(Node)
        End Sub
    End Class

    Public Class ContextMenuSettings
        Inherits SettingsCollection(Of MenuItemSettings)

        Friend Sub New(BaseSettings As ContextMenuSettings, Node As XElement)
            MyBase.New(BaseSettings, Node, "MenuItem", Nothing)
            Dim AttributeSuffix As String = Nothing
            ' The name match ignores case. For a reference record with refcode="ORG" and
            ' refview="Main", the suffix becomes "ORG__Main" and the name
            ' "ReferenceRecord_ORG__Main". With refview alone the name is "ReferenceRecord__Main",
            ' and with refcode alone it is "ReferenceRecord_ORG". Because the view part always
            ' follows a double underscore, those cases stay distinct.
            Select Case FName.ToUpper
                Case "REFERENCERECORD", "REFERENCERECORDTABLE"
                    AttributeSuffix = Node.@refcode
                    If (Node.@refview IsNot Nothing) Then
                        If AttributeSuffix Is Nothing Then
                            AttributeSuffix = ""
                        Else
                            AttributeSuffix &= "_"
                        End If
                        AttributeSuffix &= "_" & Node.@refview
                    End If
            End Select
            If (AttributeSuffix IsNot Nothing) Then
                FName &= "_" & AttributeSuffix
            End If
        End Sub

        Protected Overrides Sub CreateUnknownItem(Node As XElement)
            ' Only elements named separator, in any case, are handled. Any other unknown element
            ' is ignored.
            If Node.Name.ToString.ToLower = "separator" Then
                MyBase.CreateUnknownItem(Node)
                ' The Count check keeps Last from throwing on an empty collection. The flag goes
                ' on the last entry in FItems.
                If FItems.Count > 0 Then
                    FItems.Last.Value.Attributes("separator") = "true"
                End If
            End If
        End Sub
        Public Function Serialize() As Object
            ' Produces an object with items, one attribute collection per menu item in FItems
            ' order, and settings, this menu's own attributes.
            Return New With {Key .items = (From Item In FItems Select Item.Value.Attributes).ToArray, Key .settings = Attributes}
        End Function
    End Class

    Public Class ContextMenusSettings
        Inherits SettingsCollection(Of ContextMenuSettings)

        ''' <summary>
        ''' The first read renders the script and fixes the path, lower-cased; for example, "MyExt"
        ''' gives "~/js/m/myext_menu.js". Later reads return that same path whatever ExtensionName
        ''' they pass.
        ''' </summary>
        Default Public ReadOnly Property JSFile(ExtensionName As String) As String
            Get
                If Not IsRendered Then
                    FJSFile = [String].Format("~/js/m/{0}_menu.js", ExtensionName).ToLower
                    RenderJS()
                End If
                Return FJSFile
            End Get
        End Property

        Private IsRendered As Boolean = False
        Private FJSFile As String
        Friend Sub New(BaseSettings As ContextMenusSettings, Node As XElement)
            MyBase.New(BaseSettings, Node, "ContextMenu", Nothing)

        End Sub

        Protected Overrides Function CreateItem(BaseItem As ContextMenuSettings, Node As XElement) As ContextMenuSettings
            Return MyBase.CreateItem(BaseItem, Node)
        End Function

        Private Function Serialize() As Object
            ' Keys the dictionary by each menu's Name, including any refcode/refview suffix.
            ' ToDictionary throws if two menus end up with the same name.
            Return (From Item In Values Select key = Item.Name, value = Item.Serialize).ToDictionary(Function(Item) Item.key, Function(Item) Item.value)
        End Function

        Private Sub RenderJS()
            ' Wraps the serialized menus in a global assignment, so the page script reads them as
            ' contextMenuSettings.
            Dim TextToRender As String = [String].Format("var contextMenuSettings = {0};", WebAccess.Management.Utils.ToJSON(Serialize))
            Bundle.BaseBundle.CreateInstanse(Bundle.BundleType.JavaScript).AddString(TextToRender).ForceRelease.Render(FJSFile)
            ' Set only after Render returns. If rendering throws, the flag stays False and the
            ' next JSFile read tries again.
            IsRendered = True
        End Sub
    End Class

    Public Class CustomSelectSettings
        Inherits SettingsItem

        Protected FFillRequisites As List(Of String)
        Public ReadOnly Property FillRequisites As List(Of String)
            Get
                Return FFillRequisites
            End Get
        End Property
        Protected FSearchingRequisites As List(Of String)
        Public ReadOnly Property SearchingRequisites As List(Of String)
            Get
                Return FSearchingRequisites
            End Get
        End Property
        Protected FAfterSelectFunc As String
        Public ReadOnly Property AfterSelectFunc As String
            Get
                Return FAfterSelectFunc
            End Get
        End Property
        Protected FAllowLike As Boolean
        Public ReadOnly Property AllowLike As Boolean
            Get
                Return FAllowLike
            End Get
        End Property
        Friend Sub New(Node As XElement)
            MyBase.New(Node)
            Dim FillRequisites = Node.@fillrequisites
            Dim SearchingRequisites = Node.@searchingrequisites
            ' Splits on semicolons, trims each part and drops empty ones. For example, " A; ;B "
            ' gives ["A", "B"]. A missing attribute gives an empty list, never Nothing.
            FFillRequisites = (From S In If(FillRequisites, "").Split(CChar(";")) Select S = S.Trim Where Not [String].IsNullOrEmpty(S)).ToList
            FSearchingRequisites = (From S In If(SearchingRequisites, "").Split(CChar(";")) Select S = S.Trim Where Not [String].IsNullOrEmpty(S)).ToList
            ' Any value that IsAttributeTrue does not accept, including a missing attribute,
            ' leaves AllowLike False.
            FAllowLike = IsAttributeTrue(Node.@allowlike)
            FAfterSelectFunc = Node.@afterselectfunc
        End Sub
    End Class

    Public Class CustomRequisitesSettings
        Inherits SettingsCollection(Of CustomSelectSettings)
        Friend Sub New(BaseSettings As CustomRequisitesSettings, Node As XElement)
            MyBase.New(BaseSettings, Node, "CustomSelect", Nothing)
        End Sub
    End Class
    Public Class DialogSettings
        Inherits SettingsItem
        Implements ICustomRequisitesSettings

        Private FCustomRequisites As CustomRequisitesSettings
        Public ReadOnly Property CustomRequisites As CustomRequisitesSettings Implements ICustomRequisitesSettings.CustomRequisites
            Get
                Return FCustomRequisites
            End Get
        End Property

        Friend Sub New(BaseSettings As DialogSettings, Node As XElement)
            MyBase.New(Node)
            ' Only the first CustomRequisites child is used; any others are ignored.
            Dim SelectNode = Node.<CustomRequisites>.FirstOrDefault
            If BaseSettings IsNot Nothing Then
                ' With no CustomRequisites element the dialog reuses the base dialog's collection
                ' object. Otherwise a new collection is built on top of the base's.
                FCustomRequisites = If(SelectNode Is Nothing, BaseSettings.CustomRequisites, New CustomRequisitesSettings(BaseSettings.CustomRequisites, SelectNode))
            Else
                ' Without a base dialog or a CustomRequisites element, CustomRequisites is
                ' Nothing, so callers must check for it.
                FCustomRequisites = If(SelectNode Is Nothing, Nothing, New CustomRequisitesSettings(Nothing, SelectNode))
            End If
        End Sub
    End Class
    Public Class DialogsSettings
        Inherits SettingsCollection(Of DialogSettings)

        Friend Sub New(BaseSettings As DialogsSettings, Node As XElement)
            MyBase.New(BaseSettings, Node, "Dialog", Nothing)
        End Sub

        Protected Overrides Function CreateItem(BaseItem As DialogSettings, Node As XElement) As DialogSettings
            ' Passes the matching base dialog through, so each dialog can inherit that dialog's
            ' custom requisites.
            Return New DialogSettings(BaseItem, Node)
        End Function
    End Class
End Namespace
