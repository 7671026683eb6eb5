' Reads search-tool settings from XML. SearchSettings is a tool item whose script action calls
' CustomSearch with its own name. It holds a collection of SearchCriterion built from its
' Criterion children. Each criterion reads a checkbox flag, a group and a list of requisite
' descriptions from its requisite children.
Namespace Settings
    ''' <summary>
    ''' Plain holder of a requisite's attributes, not a SettingsItem; each value is the raw
    ''' attribute string, or Nothing when absent.
    ''' </summary>
    Public Class SearchCriterionRequisite
        Private FName As String
        Private FType As String
        Private FEDocType As String
        Private FRefCode As String
        Private FGroup As String

        Public ReadOnly Property Name As String
            Get
                Return FName
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                Return FType
            End Get
        End Property

        Public ReadOnly Property EDocType As String
            Get
                Return FEDocType
            End Get
        End Property

        Public ReadOnly Property RefCode As String
            Get
                Return FRefCode
            End Get
        End Property

        Public ReadOnly Property Group As String
            Get
                Return FGroup
            End Get
        End Property

        Friend Sub New(ByVal Node As XElement)
            FName = Node.@name
            FType = Node.@type
            FEDocType = Node.@edoctype
            FRefCode = Node.@refcode
            FGroup = Node.@group
        End Sub
    End Class

    Public Class SearchCriterion
        Inherits SettingsItem

        Private FRequisites As List(Of SearchCriterionRequisite)
        Private FIsCheckBox As Boolean
        Private FGroup As String

        Public ReadOnly Property Requisites As List(Of SearchCriterionRequisite)
            Get
                Return FRequisites
            End Get
        End Property

        Public ReadOnly Property IsCheckBox As Boolean
            Get
                Return FIsCheckBox
            End Get
        End Property

        Public ReadOnly Property Group As String
            Get
                Return FGroup
            End Get
        End Property

        Friend Sub New(ByVal Node As XElement)
            MyBase.New(Node)
            FRequisites = New List(Of SearchCriterionRequisite)
            ' A null node gives a criterion with an empty requisite list, a False checkbox flag
            ' and no group.
            If Node IsNot Nothing Then
                FIsCheckBox = IsAttributeTrue(Node.@ischeckbox)
                FGroup = Node.@group
                ' XML names are case-sensitive, so only lower-case requisite elements are read
                ' here.
                For Each ReqNode In Node.<requisite>
                    FRequisites.Add(New SearchCriterionRequisite(ReqNode))
                Next
            End If
        End Sub
    End Class

    Public Class SearchSettings
        Inherits ToolItemSettings

        Private FCriterions As SettingsCollection(Of SearchCriterion)

        Public ReadOnly Property Criterions As SettingsCollection(Of SearchCriterion)
            Get
                Return FCriterions
            End Get
        End Property

        Friend Sub New(ByVal BaseItem As ToolItemSettings, ByVal Node As XElement)
            MyBase.New(Node)
            ' Built from the base field FName after MyBase.New has run; a tool named find gets
            ' CustomSearch('find', this).
            FJSAction = "CustomSearch('" & FName & "', this)"
            ' Criteria come from this node only. BaseItem is not used and no base collection
            ' is passed.
            FCriterions = New SettingsCollection(Of SearchCriterion)(Nothing, Node, "Criterion", Nothing)
        End Sub
    End Class
End Namespace
