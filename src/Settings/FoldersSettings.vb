' Reads folder definitions from XML into settings objects that only expose getters.
' FoldersSettings collects folder elements under the name "Folder" and hands its base settings to
' the shared collection logic. Each folder becomes a FolderSettings, which looks inside its first
' Filters child and turns each filter element into a FolderFilterSettings. That filter reads its
' display attributes and wraps each Expression child in a FolderFilterExpressionSettings.
Namespace Settings
    Public Class FolderFilterSettings
        Inherits SettingsItem

        Private FText As String
        Private FTooltip As String
        Private FExpressions As List(Of FolderFilterExpressionSettings)
        Private FIsHidden As Boolean
        Private FIcon As String
        Private FIconCSSClass As String

        Public ReadOnly Property Text As String
            Get
                Return FText
            End Get
        End Property

        Public ReadOnly Property Tooltip As String
            Get
                Return FTooltip
            End Get
        End Property

        Public ReadOnly Property Expressions As List(Of FolderFilterExpressionSettings)
            Get
                Return FExpressions
            End Get
        End Property

        Public ReadOnly Property IsHidden As Boolean
            Get
                Return FIsHidden
            End Get
        End Property

        Public ReadOnly Property Icon As String
            Get
                Return FIcon
            End Get
        End Property

        Public ReadOnly Property IconCSSClass As String
            Get
                Return FIconCSSClass
            End Get
        End Property

        Friend Sub New(ByVal Node As XElement)
            MyBase.New(Node)
            FText = Node.@text
            ' Tooltip falls back to an empty string when the attribute is absent, whereas text,
            ' icon and iconcssclass stay Nothing.
            FTooltip = If(Node.@tooltip, "")
            FIcon = Node.@icon
            FIconCSSClass = Node.@iconcssclass
            FIsHidden = IsAttributeTrue(Node.@ishidden)
            ' Element names are matched exactly here, so only children named "Expression" in that
            ' exact case become expressions.
            Dim Expressions = Node.Elements("Expression")
            If Expressions IsNot Nothing Then
                FExpressions = New List(Of FolderFilterExpressionSettings)
                For Each CurrExpressionNode In Expressions
                    FExpressions.Add(New FolderFilterExpressionSettings(CurrExpressionNode))
                Next
            End If
        End Sub
    End Class

    Public Class FolderSettings
        Inherits SettingsItem

        Private FFilters As List(Of FolderFilterSettings)

        Public ReadOnly Property Filters As List(Of FolderFilterSettings)
            Get
                Return FFilters
            End Get
        End Property

        Friend Sub New(ByVal Node As XElement)
            MyBase.New(Node)
            ' The list is created before looking for Filters, so Filters is empty rather than
            ' Nothing for a folder without a Filters element.
            FFilters = New List(Of FolderFilterSettings)
            Dim FiltersNode = Node.<Filters>.FirstOrDefault
            If FiltersNode IsNot Nothing Then
                For Each CurrFilterNode In FiltersNode.Elements
                    ' Lower-casing the local name makes the match case-insensitive: Filter and
                    ' FILTER are both taken, and any other child is skipped.
                    Dim LocalName = CurrFilterNode.Name.LocalName.ToLower
                    Select Case LocalName
                        Case "filter"
                            FFilters.Add(New FolderFilterSettings(CurrFilterNode))
                    End Select
                Next
            End If
        End Sub
    End Class

    Public Class FoldersSettings
        Inherits SettingsCollection(Of FolderSettings)

        Friend Sub New(ByVal BaseSettings As FoldersSettings, ByVal Node As XElement)
            MyBase.New(BaseSettings, Node, "Folder", Nothing)
        End Sub
    End Class
End Namespace
