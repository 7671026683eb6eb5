' Reads reference settings from XML. Each Reference element becomes a ReferenceSettings that
' records an optional custom class name and a map from requisite names to replacement names taken
' from its Requisite children. ReferencesSettings gathers these under the element name "Reference"
' and builds each item directly from its node, ignoring any base item.
Imports System.Xml.Linq

Namespace Settings
#Region "ReferenceSettings"
    Public Class ReferenceSettings
        Inherits SettingsItem

        Private FNode As XElement
        Private FRequisiteReplacements As Dictionary(Of String, String)
        Private FCustomBusinessLogicClass As String
        Default Public ReadOnly Property RequisiteReplacement(ByVal RequisiteName As String) As String
            Get
                ' A name with no replacement returns Nothing rather than throwing.
                If FRequisiteReplacements.ContainsKey(RequisiteName) Then
                    Return FRequisiteReplacements(RequisiteName)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property RequisiteReplacements As IDictionary(Of String, String)
            Get
                Return FRequisiteReplacements
            End Get
        End Property

        Public ReadOnly Property CustomBusinessLogicClass As String
            Get
                Return FCustomBusinessLogicClass
            End Get
        End Property

        Public Function CustomBusinessLogicClassType() As Type
            If String.IsNullOrEmpty(FCustomBusinessLogicClass) Then Return Nothing
            ' The second and third arguments ask for no exception on failure and a
            ' case-insensitive lookup, so a name that cannot be resolved yields Nothing.
            Return System.Type.GetType(FCustomBusinessLogicClass, False, True)
        End Function

        Friend Sub New(ByVal Node As XElement)
            MyBase.New(Node)
            Dim REPLACEWITH As String

            FRequisiteReplacements = New Dictionary(Of String, String)

            FNode = Node
            FCustomBusinessLogicClass = Node.@class
            For Each CurrRequisiteNode In Node.<Requisite>
                Node = CurrRequisiteNode
                ' Keeps only the part after the first dot, and the brackets are stripped below:
                ' "Doc.[Name]" gives "[Name]" and then "Name"; with more dots, "A.B.C" gives "B".
                If Node.@replacewith.Contains(".") Then
                    REPLACEWITH = Node.@replacewith.Split(".")(1)
                Else
                    REPLACEWITH = Node.@replacewith
                End If

                ' Dictionary.Add throws ArgumentException if two Requisite elements share a name;
                ' keys are compared case-sensitively.
                FRequisiteReplacements.Add(Node.@name, REPLACEWITH.Trim("[", "]"))
            Next
        End Sub

    End Class
#End Region

#Region "ReferencesSettings"
    Public Class ReferencesSettings
        Inherits SettingsCollection(Of ReferenceSettings)

        Friend Sub New(ByVal BaseSettings As ReferencesSettings, ByVal Node As XElement)
            MyBase.New(BaseSettings, Node, "Reference", Nothing)
        End Sub
        Protected Overrides Function CreateItem(ByVal BaseItem As ReferenceSettings, ByVal Node As XElement) As ReferenceSettings
            Return New ReferenceSettings(Node)
        End Function
    End Class
#End Region
End Namespace
