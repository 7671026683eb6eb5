' Builds card-related settings objects from XML: field access modes, lists of reports, standard
' routes and wizards, and per-card settings layered over base settings. A card entry is keyed by
' name plus an optional code and view. CardContainer keeps raw card nodes per extension, and Get
' scores them against a key built from the current request URL, then merges the best entry and its
' less specific relatives over the default card settings. CardSettings takes its tool panel, tabs
' and custom requisites from a base object when its own node lacks them. CardsSettings records
' each created node by name so coded cards can be rebuilt once the whole collection exists.
Imports System.Xml.Linq
Imports TelreLor.Foundation
Imports SBRSE.XmlHelper
Imports System.IO
Imports System.Web

Namespace Settings

    ''' <summary>
    ''' Список полей по доступности для карточки
    ''' </summary>
    Public Class AvailableReferences
        Inherits SettingsCollection(Of AvailableReference)

        ''' <summary>
        ''' Backing field; the constructor sets it to None before anything else, so a missing node
        ''' or missing RemainReferences element leaves None.
        ''' </summary>
        Private FRemainsAccessMode As ItemAccessMode
        ''' <summary>
        ''' Настройка доступности полей таблиц предупреждений об оставшихся замещениях
        ''' </summary>
        Public Property RemainsAccessMode As ItemAccessMode
            Get
                Return FRemainsAccessMode
            End Get
            Set(value As ItemAccessMode)
                FRemainsAccessMode = value
            End Set
        End Property

#Region "Методы доступа к таблицам предупреждений о замещениях и др"

        ''' <summary>
        ''' The node's own access attribute becomes the default for every entry whose mode is still
        ''' Default after the base constructor has run; a RemainReferences child sets
        ''' RemainsAccessMode separately.
        ''' </summary>
        Friend Sub New(BaseSettings As AvailableReferences, Node As XElement)
            MyBase.New(BaseSettings, Node, "Reference")

            FRemainsAccessMode = ItemAccessMode.None

            If Node Is Nothing Then Exit Sub

            ' The child axis returns an empty sequence, not Nothing, when the element is absent;
            ' @access on an empty sequence gives Nothing, which the IsNullOrEmpty check maps to
            ' None.
            Dim RemInfoNodes As IEnumerable(Of XElement) = Node.<RemainReferences>
            If RemInfoNodes IsNot Nothing Then
                Dim remInfoAccessModeAttr As String = RemInfoNodes.@access

                If String.IsNullOrEmpty(remInfoAccessModeAttr) Then

                    FRemainsAccessMode = ItemAccessMode.None
                Else

                    ' Parsing ignores case and maps any other text to None, e.g. "readOnly" gives
                    ' ReadOnly and "write" gives None.
                    Select Case remInfoAccessModeAttr.ToUpper()
                        Case "READONLY" : FRemainsAccessMode = ItemAccessMode.ReadOnly
                        Case "FULL" : FRemainsAccessMode = ItemAccessMode.Full
                        Case Else : FRemainsAccessMode = ItemAccessMode.None
                    End Select

                End If
            End If
            ' Same parsing as above, applied to the root element's attribute.
            Dim AccessModeAttr As String = Node.@access
            Dim DefaultAccessMode As ItemAccessMode
            If String.IsNullOrEmpty(AccessModeAttr) Then
                DefaultAccessMode = ItemAccessMode.None
            Else

                Select Case AccessModeAttr.ToUpper()
                    Case "READONLY" : DefaultAccessMode = ItemAccessMode.ReadOnly
                    Case "FULL" : DefaultAccessMode = ItemAccessMode.Full
                    Case Else : DefaultAccessMode = ItemAccessMode.None
                End Select
            End If

            ' Only entries left at Default change; an explicit mode on an entry wins. Example:
            ' root access="full" turns a Default entry into Full and leaves a ReadOnly one as
            ' ReadOnly.
            For Each availableRef In Values
                If availableRef.AccessMode = ItemAccessMode.Default Then
                    availableRef.AccessMode = DefaultAccessMode
                End If
            Next
        End Sub

#End Region

    End Class

    Public Class AvailableReport
        Inherits AvailableObject

        Friend Sub New(Node As XElement)
            MyBase.New(Node)
            ' Visibility comes only from the "visible" attribute, checked by IsAttributeTrue.
            Me.FIsVisible = IsAttributeTrue(Node.@visible)
        End Sub

    End Class

    ''' <summary>
    ''' Список отчетов
    ''' </summary>
    Public Class AvailableReports
        Inherits SettingsCollection(Of AvailableReport)

        Friend Sub New(BaseSettings As AvailableReports, Node As XElement)
            ' Children named "Report" form the list, merged with the base list passed in.
            MyBase.New(BaseSettings, Node, "Report")
        End Sub

    End Class

    ''' <summary>
    ''' Список стандартных маршрутов
    ''' </summary>
    Public Class AvailableStandardRoutes
        Inherits SettingsCollection(Of AvailableObject)

        Friend Sub New(BaseSettings As AvailableStandardRoutes, Node As XElement)
            ' Same pattern as the reports list, with "StandardRoute" as the child element name.
            MyBase.New(BaseSettings, Node, "StandardRoute")
        End Sub

    End Class

    Public Class AvailableWizards
        Inherits SettingsCollection(Of AvailableObject)

        Friend Sub New(BaseSettings As AvailableWizards, Node As XElement)
            ' Same pattern, with "Wizard" as the child element name.
            MyBase.New(BaseSettings, Node, "Wizard")
        End Sub

    End Class

    ''' <summary>
    ''' Класс уникального идентификатора настойки карточки
    ''' </summary>
    Friend Class CardContainerKey
        ''' <summary>
        ''' Extension that supplied the card node; Match gives one extra point when it equals the
        ''' requested key's extension.
        ''' </summary>
        Public ExtensionName As String

        ''' <summary>
        ''' Имя карточки
        ''' </summary>
        Public Name As String

        ''' <summary>
        ''' Код, например код справочника
        ''' </summary>
        Public Code As String

        ''' <summary>
        ''' Идентификатор представления
        ''' </summary>
        Public View As String

        ''' <summary>
        ''' Определяет, может ли карточка данного типа иметь код
        ''' </summary>
        Public Function IsValid() As Boolean
            If Me.View Is "" OrElse Me.Code Is "" OrElse Me.ExtensionName Is "" Then Return False

            ' Name must not be Nothing, because ToUpper is called on it. Reference and job kinds
            ' accept a code and a view, but a view needs a code; EDocument and Wizard reject a
            ' view; any other name rejects both. Example: Name "Job", View "7", Code Nothing gives
            ' False.
            Select Case Me.Name.ToUpper()
                Case "REFERENCERECORD", "REFERENCE"
                    If Me.View IsNot Nothing AndAlso Code Is Nothing Then Return False
                    Return True
                Case "EDOCUMENT"
                    Return Me.View Is Nothing
                Case "WIZARD"
                    Return Me.View Is Nothing
                Case "JOB", "CONTROLJOB", "NOTICE"
                    If Me.View IsNot Nothing AndAlso Code Is Nothing Then Return False
                    Return True
                Case Else
                    If Me.View IsNot Nothing OrElse Me.Code IsNot Nothing Then Return False
                    Return True
            End Select

        End Function

        ''' <summary>
        ''' Counts the set parts: 0 for neither, 1 for code or view alone, 2 for both. Get uses it
        ''' to decide which less specific entries to merge.
        ''' </summary>
        Public ReadOnly Property PowerLevel As Integer
            Get
                Return If(Me.Code Is Nothing, 0, 1) + If(Me.View Is Nothing, 0, 1)
            End Get
        End Property

        ''' <summary>
        ''' Me is the stored entry and OtherKey is the request. A different name scores 0; otherwise
        ''' the base is 10, plus 10 for each equal code and view, plus 1 for the same extension. A
        ''' stored part that differs scores 0, while a stored Nothing part simply earns no bonus.
        ''' Example: stored {Job, "R1", Nothing, A} against {Job, "R1", "7", A} scores 10+10+0+1 =
        ''' 21.
        ''' </summary>
        Public Function Match(OtherKey As CardContainerKey) As Integer
            If OtherKey.Name <> Me.Name Then Return 0
            Dim ret As Integer = 10

            If OtherKey.Code = Me.Code Then
                ret += 10
            ElseIf Me.Code IsNot Nothing Then
                Return 0
            End If

            If OtherKey.View = Me.View Then
                ret += 10
            ElseIf Me.View IsNot Nothing Then
                Return 0
            End If

            If OtherKey.ExtensionName = Me.ExtensionName Then
                ret += 1
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Возвращает уникальный идентификатор настопройки карточки по url
        ''' </summary>
        Public Shared Function FromURL() As CardContainerKey

            ' Needs a live HttpContext; the path is lowercased so page matching ignores case.
            Dim request As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
            Dim pageName As String = request.Path.ToLower()

            ' Empty or missing parameters become Nothing, because IsValid, PowerLevel and Match
            ' treat only Nothing as an absent part.
            Dim GetParam As Func(Of String, String) = Function(Param) As String
                                                          Dim res As String = Management.Utils.GetParamInURL(Management.Utils.GuessEncoding(request), Param, Nothing)
                                                          If String.IsNullOrEmpty(res) Then Return Nothing
                                                          Return res
                                                      End Function

            Dim Key As CardContainerKey
            Select Case pageName
                Case "/reference.aspx"
                    Key = New CardContainerKey() With {.Name = "ReferenceRecord", .Code = GetParam("compcode"), .View = GetParam("refview")}
                Case "/doc.aspx"
                    ' The document's card type code becomes the key code; if no document is found,
                    ' Code stays Nothing.
                    Dim doc As TelreLor.WebAccess.API.EDocument = WebSession.Context.EDocuments.GetDocumentByID(CInt(GetParam("id")))
                    Key = New CardContainerKey() With {.Name = "EDocument", .Code = If(doc Is Nothing, Nothing, doc.CardType.Code)}
                Case "/task.aspx" : Key = New CardContainerKey() With {.Name = "Task"}
                Case "/job.aspx" : Key = New CardContainerKey() With {.Name = "Job"}
                Case "/folder.aspx" : Key = New CardContainerKey() With {.Name = "Folder"}
                Case "/settings.aspx" : Key = New CardContainerKey() With {.Name = "Settings"}
                ' Any page not listed here cannot be mapped to a card.
                Case Else : Throw New Exception("CANNOT_GET_CARD_FROM_URL")
            End Select

            ' Every key built here carries the current extension's name, which Match rewards.
            Key.ExtensionName = WebAccess.Extension.Current.Name
            Return Key

        End Function

    End Class

    ''' <summary>
    ''' Коллекция, содержащая настройки карточки
    ''' </summary>
    Friend Class CardContainer

#Region "Методы доступа к таблицам предупреждений о замещениях и др"

        ''' <summary>
        ''' Kept in insertion order; Get relies on a stable sort, so among equal scores the earliest
        ''' added entry wins.
        ''' </summary>
        Private Items As New List(Of CardContainerItem)

        ''' <summary>
        ''' Key parts come from the node under the same attribute names CardSettings uses for
        ''' AddCode; names not listed here get neither code nor view. Duplicates are not checked, so
        ''' repeated entries are all kept.
        ''' </summary>
        Public Sub Add(ExtensionName As String, CardSettingsNode As XElement)

            Dim Settings As New SettingsItem(CardSettingsNode)
            Dim Key As New CardContainerKey() With {.ExtensionName = ExtensionName, .Name = Settings.Name}

            Select Case Key.Name.ToLower()
                Case "referencerecord", "reference"
                    Key.Code = Settings("refcode")
                    Key.View = Settings("refview")
                Case "edocument"
                    Key.Code = Settings("edoctype")
                Case "job", "controljob", "notice"
                    Key.Code = Settings("standardroutecode")
                    Key.View = Settings("blockid")
                Case "wizard"
                    Key.Code = Settings("code")
            End Select

            Items.Add(New CardContainerItem With {.Key = Key, .Value = CardSettingsNode})
        End Sub

        Public Sub RemoveAllByExtensionName(ExtensionName As String)
            ' The matches are copied into a list first, so Items is not changed while the query is
            ' still enumerating it.
            For Each ItemToRemove As CardContainerItem In (From item As CardContainerItem In Items
                                                                   Where item.Key.ExtensionName = ExtensionName
                                                                   Select item).ToList()
                Items.Remove(ItemToRemove)
            Next
        End Sub

        Public Function [Get](Key As CardContainerKey) As CardSettings

            ' Invalid keys and mobile requests skip the stored entries and get the default
            ' settings for the name.
            If Not Key.IsValid OrElse Management.Utils.IsMobile Then Return Extension.DefaultSettings.CardsSettings(Key.Name)

            ' Sorted by score, highest first; ties keep insertion order.
            Dim MaxMatchItem As CardContainerItem = (From Item As CardContainerItem In Items
                                                    Order By Item.Key.Match(Key) Descending).FirstOrDefault()
            ' A top score of 0 means no stored entry fits the name, code and view, so defaults are
            ' used.
            If MaxMatchItem Is Nothing OrElse MaxMatchItem.Key.Match(Key) <= 0 Then Return Extension.DefaultSettings.CardsSettings(Key.Name)

            Dim ItemsToMerge As IEnumerable(Of CardContainerItem) = {MaxMatchItem}

            ' For a best entry with both code and view, also take entries from the same extension
            ' with the same name and code but no view.
            If MaxMatchItem.Key.PowerLevel >= 2 Then
                Dim ItemsToMerge2 As IEnumerable(Of CardContainerItem) = From Item As CardContainerItem In Items
                                                                        Where Item.Key.ExtensionName = MaxMatchItem.Key.ExtensionName AndAlso
                                      Item.Key.Name = MaxMatchItem.Key.Name AndAlso
                                      Item.Key.Code = MaxMatchItem.Key.Code AndAlso
                                      Item.Key.View Is Nothing
                ItemsToMerge = ItemsToMerge.Concat(ItemsToMerge2)
            End If

            ' For a best entry with a code or view, also take entries from the same extension and
            ' name that have no code.
            If MaxMatchItem.Key.PowerLevel >= 1 Then
                Dim ItemsToMerge1 As IEnumerable(Of CardContainerItem) = From Item As CardContainerItem In Items
                                                                        Where Item.Key.ExtensionName = MaxMatchItem.Key.ExtensionName AndAlso
                                      Item.Key.Name = MaxMatchItem.Key.Name AndAlso
                                      Item.Key.Code Is Nothing
                ItemsToMerge = ItemsToMerge.Concat(ItemsToMerge1)
            End If

            ' Reversing puts the least specific entries first and the best last, so later merges
            ' override earlier ones. Example: [best, code-only, plain] becomes [plain, code-only,
            ' best].
            ItemsToMerge = ItemsToMerge.Reverse

            ' The first, least specific, item is laid over the default settings for its name. The
            ' loop then applies each item again in order, so the best entry is applied last.
            Dim Result As CardSettings = New CardSettings(Extension.DefaultSettings.CardsSettings(ItemsToMerge.First().Key.Name), ItemsToMerge.First().Value)
            For Each ItemToMerge As CardContainerItem In ItemsToMerge
                Result = New CardSettings(Result, ItemToMerge.Value)
            Next
            ' All merged items share the best item's extension, so the first item's extension name
            ' is the best one's.
            Result.FExtensionName = ItemsToMerge.First().Key.ExtensionName
            Return Result
        End Function

#End Region

        ''' <summary>
        ''' Pairs a parsed key with the raw node, which is parsed again into CardSettings only when
        ''' Get merges it.
        ''' </summary>
        Private Class CardContainerItem
            Public Key As CardContainerKey
            Public Value As XElement
        End Class
    End Class

    ''' <summary>
    ''' Содержимое карточки
    ''' </summary>
    Public Class CardContentElement
        Inherits SettingsItem

#Region "Методы доступа к таблицам предупреждений о замещениях и др"

        Friend Sub New(Node As XElement)
            MyBase.New(Node)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Индивидуальные настройки карточки
    ''' </summary>
    Public Class CardSettings
        Inherits SettingsItem
        Implements ICustomRequisitesSettings

        ''' <summary>
        ''' Also appended to the card's name, so cards that differ only by code or view get distinct
        ''' names.
        ''' </summary>
        Private FAddCode As String
        ''' <summary>
        ''' Дополнительный к имени код подстановки настроек. Например: код справочника для справочника, код типа для электронного документа.
        ''' </summary>
        Public ReadOnly Property AddCode As String
            Get
                Return FAddCode
            End Get
        End Property


        Private FCustomCardFormClass As String
        Public ReadOnly Property CustomCardFormClass As String
            Get
                Return Me.FCustomCardFormClass
            End Get
        End Property

        Private FCustomWorkCardClass As String
        Public ReadOnly Property CustomWorkCardClass As String
            Get
                Return Me.FCustomWorkCardClass
            End Get
        End Property
        ''' <summary>
        ''' Same lookup as for the form class: empty name or unknown type gives Nothing, with case
        ''' ignored.
        ''' </summary>
        Public Function CustomWorkCardClassType() As Type

            If String.IsNullOrEmpty(FCustomWorkCardClass) Then Return Nothing
            Return System.Type.GetType(FCustomWorkCardClass, False, True)

        End Function

        Private FTabs As CardTabsSettings
        Public ReadOnly Property Tabs As CardTabsSettings
            Get
                Return FTabs
            End Get
        End Property

        Friend FToolPanel As ToolPanelSettings
        Public ReadOnly Property ToolPanel As ToolPanelSettings
            Get
                Return FToolPanel
            End Get
        End Property

        Private FCustomRequisites As CustomRequisitesSettings
        Public ReadOnly Property CustomRequisites As CustomRequisitesSettings Implements ICustomRequisitesSettings.CustomRequisites
            Get
                Return FCustomRequisites
            End Get
        End Property

        Private FJSFile As String
        Public ReadOnly Property JSFile As String
            Get
                ' Without its own jsfile attribute, the card uses its extension's script file, or
                ' Nothing if no extension name has been set yet.
                If Me.FJSFile Is Nothing Then
                    If Me.ExtensionName Is Nothing Then
                        Return Nothing
                    Else
                        Return Extension.Extensions(Me.ExtensionName).JSFile
                    End If
                Else
                    Return Me.FJSFile
                End If
            End Get
        End Property

        Friend FExtensionName As String
        Public ReadOnly Property ExtensionName As String
            Get
                Return Me.FExtensionName
            End Get
        End Property

        ''' <summary>
        ''' Example: refcode "R" with refview "V" gives AddCode "R_" then "R__V" and name
        ''' "ReferenceRecord_R__V"; refview alone gives "_V". The job kinds build their code the
        ''' same way from standardroutecode and blockid.
        ''' </summary>
        Friend Sub New(BaseSettings As CardSettings, Node As XElement)
            MyBase.New(Node)

            ' Полям карточки справочника, электронного документа и задаче установим додолнительные свойства имени

            Select Case Me.FName.ToUpper()
                Case "EDOCUMENT"
                    Me.FAddCode = Node.@edoctype
                Case "REFERENCERECORD", "REFERENCE"
                    Me.FAddCode = Node.@refcode
                    If Node.@refview IsNot Nothing Then

                        If Me.FAddCode Is Nothing Then
                            Me.FAddCode = ""
                        Else
                            Me.FAddCode &= "_"
                        End If

                        Me.FAddCode &= "_" & Node.@refview
                    End If
                Case "JOB", "CONTROLJOB", "NOTICE"
                    Me.FAddCode = Node.@standardroutecode
                    If Node.@blockid IsNot Nothing Then

                        If Me.FAddCode Is Nothing Then
                            Me.FAddCode = ""
                        Else
                            Me.FAddCode &= "_"
                        End If

                        Me.FAddCode &= "_" & Node.@blockid
                    End If
                Case "WIZARD"
                    Me.FAddCode = Node.@code
            End Select
            ' A card with no code keeps its plain name, such as "Task".
            If Not Me.FAddCode Is Nothing Then
                Me.FName &= "_" & Me.FAddCode
            End If


            Me.FCustomCardFormClass = Node.@customcardformclass
            Me.FCustomWorkCardClass = Node.@customworkcardclass
            Me.FJSFile = Node.@jsfile

            Dim ToolPanelNode As XElement = Node.<ToolPanel>.FirstOrDefault
            Dim TabsNode As XElement = Node.<Tabs>.FirstOrDefault
            Dim CustomRequisitesNode = Node.<CustomRequisites>.FirstOrDefault

            ' A missing child element reuses the base object's instance; a present one is built
            ' over the base's value. The tool panel is resolved first because the tabs are given
            ' it.
            If BaseSettings IsNot Nothing Then
                Me.FToolPanel = If(ToolPanelNode Is Nothing, BaseSettings.ToolPanel, New ToolPanelSettings(BaseSettings.ToolPanel, ToolPanelNode))
                Me.FTabs = If(TabsNode Is Nothing, BaseSettings.Tabs, New CardTabsSettings(Me.FToolPanel, BaseSettings.Tabs, TabsNode))
                Me.FCustomRequisites = If(CustomRequisitesNode Is Nothing, BaseSettings.CustomRequisites, New CustomRequisitesSettings(BaseSettings.CustomRequisites, CustomRequisitesNode))
            Else
                Me.FToolPanel = If(ToolPanelNode Is Nothing, Nothing, New ToolPanelSettings(Nothing, ToolPanelNode))
                Me.FTabs = If(TabsNode Is Nothing, Nothing, New CardTabsSettings(Me.FToolPanel, Nothing, TabsNode))
                Me.FCustomRequisites = If(CustomRequisitesNode Is Nothing, Nothing, New CustomRequisitesSettings(Nothing, CustomRequisitesNode))
            End If
        End Sub

        ''' <summary>
        ''' A tab's own tool panel takes precedence; otherwise the card-level one is returned.
        ''' </summary>
        Public Function GetToolPanelForTab(TabName As String) As ToolPanelSettings
            If Me.Tabs.Contains(TabName) AndAlso Me.Tabs(TabName).ToolPanel IsNot Nothing Then Return Me.Tabs(TabName).ToolPanel
            Return Me.ToolPanel
        End Function

        ''' <summary>
        ''' Type lookup ignores case and returns Nothing instead of throwing when the type is not
        ''' found.
        ''' </summary>
        Public Function GetCustomCardFormClassType() As System.Type
            If String.IsNullOrEmpty(Me.CustomCardFormClass) Then Return Nothing
            Return System.Type.GetType(Me.CustomCardFormClass, False, True)
        End Function

    End Class

    ''' <summary>
    ''' Коллекция индивидуальных настроек карточек
    ''' </summary>
    Public Class CardsSettings
        Inherits SettingsCollection(Of CardSettings)

        ''' <summary>
        ''' Node of each created card by name; filled by CreateItem while the base constructor
        ''' builds the items, then cleared at the end of the constructor.
        ''' </summary>
        Private FNodes As Dictionary(Of String, XElement)

        Friend Sub New(BaseSettings As CardsSettings, Node As XElement)
            MyBase.New(BaseSettings, Node, "Card")

            ' Теперь подстановка для ...WithCode
            For Each Item As CardSettings In Values.ToList()
                ' A card with an AddCode is rebuilt with the item found under its Type as base and
                ' its own recorded node. Values is copied first because FItems is assigned inside
                ' the loop.
                If Item.AddCode IsNot Nothing AndAlso FNodes IsNot Nothing AndAlso FNodes.ContainsKey(Item.Type) Then
                    FItems(Item.Name) = New CardSettings(Me(Item.Type), FNodes(Item.Name))
                End If
            Next
            ' Nodes are needed only during construction, so the reference is dropped.
            FNodes = Nothing

        End Sub

        ''' <summary>
        ''' Recorded under the final name, including any AddCode suffix; a later node with the same
        ''' name replaces the earlier one in FNodes.
        ''' </summary>
        Protected Overrides Function CreateItem(BaseItem As CardSettings, Node As XElement) As CardSettings

            Dim Result As New CardSettings(BaseItem, Node)
            If FNodes Is Nothing Then FNodes = New Dictionary(Of String, XElement)
            FNodes(Result.Name) = Node
            Return Result
        End Function
    End Class

End Namespace
