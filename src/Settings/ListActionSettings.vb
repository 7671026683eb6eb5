' Turns list-action XML into settings and publishes them to the browser as a generated script.
' Each ListAction element becomes a ListActionSettings holding its item children as
' ListActionItemSettings, and ListActionsSettings collects them by name. The first read of JSFile
' serializes the whole collection to JSON and writes it as a script that assigns
' listActionsSettings. It also caches the resulting path, so later reads reuse that file.
Imports TelreLor.WebAccess.Management

Namespace Settings
    Public Class ListActionItemSettings
        Inherits SettingsItem

        Private FText As String
        Private FIcon As String
        Private FJSAction As String
        Private FNeedShow As String
        Private FHyperLink As String
        Private FInNewWindow As Boolean

        Public ReadOnly Property Text As String
            Get
                Return FText
            End Get
        End Property

        Public ReadOnly Property Icon As String
            Get
                Return FIcon
            End Get
        End Property

        Public ReadOnly Property JSAction As String
            Get
                Return FJSAction
            End Get
        End Property

        Public ReadOnly Property NeedShow As String
            Get
                Return FNeedShow
            End Get
        End Property

        Public ReadOnly Property HyperLink As String
            Get
                Return FHyperLink
            End Get
        End Property

        Public ReadOnly Property InNewWindow As Boolean
            Get
                Return FInNewWindow
            End Get
        End Property

        Friend Sub New(ByVal Node As XElement)
            MyBase.New(Node)
            FText = Node.@text
            FIcon = Node.@icon
            FJSAction = Node.@jsaction
            FNeedShow = Node.@needshow
            FHyperLink = Node.@hyperlink
            ' Only innewwindow goes through IsAttributeTrue; the other attributes are kept as raw
            ' strings, Nothing when absent.
            FInNewWindow = IsAttributeTrue(Node.@innewwindow)
        End Sub
    End Class

    Public Class ListActionSettings
        Inherits SettingsItem

        Private FItems As New List(Of ListActionItemSettings)

        Public ReadOnly Property Items As List(Of ListActionItemSettings)
            Get
                Return FItems
            End Get
        End Property

        Friend Sub New(ByVal Node As XElement)
            MyBase.New(Node)
            ' Child names are lower-cased before matching, so Item and ITEM count as items too;
            ' any other child is ignored.
            For Each CurrActionItemNode In Node.Elements
                Dim LocalName = CurrActionItemNode.Name.LocalName.ToLower
                Select Case LocalName
                    Case "item"
                        FItems.Add(New ListActionItemSettings(CurrActionItemNode))
                End Select
            Next
        End Sub


        Public Function Serialize() As Object
            ' The result pairs each item's Attributes, in document order, with this action's own
            ' Attributes, ready for JSON output.
            Return New With {.items = FItems.Select(Function(Item) Item.Attributes).ToArray(), .settings = Attributes}
        End Function
    End Class

    Public Class ListActionsSettings
        Inherits SettingsCollection(Of ListActionSettings)

        Private FJSFile As String
        Private IsRendered As Boolean = False

        Default Public ReadOnly Property JSFile(ByVal ExtensionName As String) As String
            Get
                ' The path is built and the script rendered only once, so only the first caller's
                ' ExtensionName is used: MyExt gives ~/js/m/myext_action.js, and later calls
                ' return that path whatever name they pass.
                If Not IsRendered Then
                    FJSFile = String.Format("~/js/m/{0}_action.js", ExtensionName).ToLower
                    RenderJS()
                End If
                Return FJSFile
            End Get
        End Property

        Friend Sub New(ByVal BaseSettings As ListActionsSettings, ByVal Node As XElement)
            MyBase.New(BaseSettings, Node, "ListAction", Nothing)
        End Sub

        Private Function Serialize() As Object
            ' Builds a map from each entry's Name to its serialized form; ToDictionary throws if
            ' two entries share a Name.
            Return Values.Select(Function(Item) New With {.key = Item.Name, .value = Item.Serialize}).ToDictionary(Function(Item) Item.key, Function(Item) Item.value)
        End Function

        Private Sub RenderJS()
            Dim Str = String.Format("var listActionsSettings = {0};", Utils.ToJSON(Serialize))
            Bundle.BaseBundle.CreateInstanse(Bundle.BundleType.JavaScript).AddString(Str).ForceRelease.Render(FJSFile)
            ' The flag is set only after the bundle renders, so if rendering throws, the next
            ' JSFile read builds and renders again.
            IsRendered = True
        End Sub
    End Class
End Namespace
