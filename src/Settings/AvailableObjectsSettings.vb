Imports System.Xml.Linq
Imports System.Collections.Generic
Imports System.Linq

Namespace Settings
''' <summary>
''' AvailableEDocKinds holds plain AvailableObject entries, so each kind carries only the
''' SettingsItem data and the visibility flag, with no extra attributes.
''' </summary>
Public Class AvailableEDocKinds
    Inherits SettingsCollection(Of AvailableObject)

    ''' <summary>
    ''' The AvailableObjectsSettings constructor calls this with Nothing for both arguments when it
    ''' has no node. AddRange(XElement) passes the current collection as BaseSettings and stores the
    ''' result in its place.
    ''' </summary>
    Friend Sub New(ByVal BaseSettings As AvailableEDocKinds, ByVal Node As XElement)
        MyBase.New(BaseSettings, Node, "EDocKind")
    End Sub
End Class
''' <summary>
''' An available object that also reads an events flag and a default view name from its element.
''' </summary>
Public Class AvailableEDocType
    Inherits AvailableObject


    ''' <summary>
    ''' Set only at construction and never exposed for writing, so AddRange(List) leaves it as it
    ''' was loaded.
    ''' </summary>
    Private FIsEvents As Boolean
    Public ReadOnly Property IsEvents() As Boolean
        Get
            Return FIsEvents
        End Get
    End Property
    Private FDefaultView As String
    ''' <summary>
    ''' The setter is Friend, so only code in this assembly can replace the view after construction.
    ''' </summary>
    Public Property DefaultView() As String
        Get
            Return FDefaultView
        End Get
        Friend Set(ByVal value As String)
            FDefaultView = value
        End Set
    End Property


    Friend Sub New(ByVal Node As XElement)
        MyBase.New(Node)
        ' Here events is only a Boolean through IsAttributeTrue, while AvailableReference parses
        ' the same attribute into three states.
        FIsEvents = IsAttributeTrue(Node.@events)
        ' A present view attribute wins even when empty; defaultview is read only when view is
        ' absent.
        If Node.@view IsNot Nothing Then
            FDefaultView = Node.@view
        Else
            ' If neither attribute exists, the view stays Nothing. AvailableReference.DefaultView
            ' falls back to "" in that case.
            FDefaultView = Node.@defaultview
        End If
    End Sub
End Class
''' <summary>
''' When AddRange(List) merges two settings objects, these entries are matched by Name.
''' </summary>
Public Class AvailableEDocTypes
    Inherits SettingsCollection(Of AvailableEDocType)

    Friend Sub New(ByVal BaseSettings As AvailableEDocTypes, ByVal Node As XElement)
        MyBase.New(BaseSettings, Node, "EDocType")
    End Sub
End Class
''' <summary>
''' The common base for the item types here. It adds only a visibility flag on top of SettingsItem.
''' </summary>
Public Class AvailableObject
    Inherits SettingsItem

    Protected FIsVisible As Boolean

    Friend Sub New(ByVal BaseSettings As AvailableReferences, ByVal Node As XElement)
        MyBase.New(Node)
        FIsVisible = True
        ' Visibility ends up as the result of IsAttributeEmptyOrNotFalse for the visible
        ' attribute, whatever the previous line assigned. Both constructors compute it the same
        ' way.
        FIsVisible = IsAttributeEmptyOrNotFalse(Node.@visible)
    End Sub

    Friend Sub New(ByVal Node As XElement)
        MyBase.New(Node)
        FIsVisible = True
        FIsVisible = IsAttributeEmptyOrNotFalse(Node.@visible)
    End Sub


    ''' <summary>
    ''' The base returns the value fixed at construction. FIsVisible is Protected, so subclasses may
    ''' also change it.
    ''' </summary>
    Public Overridable ReadOnly Property IsVisible() As Boolean
        Get
            Return FIsVisible
        End Get
    End Property
End Class
''' <summary>
''' Groups the six kinds of visible objects, each read from a same-named child element.
''' </summary>
Public Class AvailableObjectsSettings
    ''' <summary>
    ''' AddRange(XElement) replaces these six collection fields rather than changing them. A
    ''' collection obtained earlier from a property therefore keeps its older contents, while
    ''' AddRange(List) changes the current collections in place.
    ''' </summary>
    Private FReferences As AvailableReferences
    Public ReadOnly Property References() As AvailableReferences
        Get
            Return FReferences
        End Get
    End Property
    Private FEDocTypes As AvailableEDocTypes
    Public ReadOnly Property EDocTypes() As AvailableEDocTypes
        Get
            Return FEDocTypes
        End Get
    End Property
    Private FEDocKinds As AvailableEDocKinds
    Public ReadOnly Property EDocKinds() As AvailableEDocKinds
        Get
            Return FEDocKinds
        End Get
    End Property
    Private FStandardRoutes As AvailableStandardRoutes
    Public ReadOnly Property StandardRoutes() As AvailableStandardRoutes
        Get
            Return FStandardRoutes
        End Get
    End Property
    Private FWizards As AvailableWizards
    Public ReadOnly Property Wizards() As AvailableWizards
        Get
            Return FWizards
        End Get
    End Property
    Private FReports As AvailableReports
    Public ReadOnly Property Reports() As AvailableReports
        Get
            Return FReports
        End Get
    End Property


    ''' <summary>
    ''' When Node is given, BaseSettings must not be Nothing because its fields are read. A missing
    ''' child element passes Nothing to that collection.
    ''' </summary>
    Public Sub New(ByVal BaseSettings As AvailableObjectsSettings, ByVal Node As XElement)
        ' For example, New AvailableObjectsSettings(Nothing, Nothing) gives six collections with
        ' no base. A second instance built from that one and a node then layers that node's child
        ' elements over the first instance's collections.
        If Node IsNot Nothing Then
            ' FirstOrDefault takes only the first References child, so later duplicates are
            ' ignored. With no such child, Nothing is passed on.
            FReferences = New AvailableReferences(BaseSettings.FReferences, Node.<References>.FirstOrDefault())
            FEDocTypes = New AvailableEDocTypes(BaseSettings.FEDocTypes, Node.<EDocTypes>.FirstOrDefault())
            FEDocKinds = New AvailableEDocKinds(BaseSettings.FEDocKinds, Node.<EDocKinds>.FirstOrDefault())
            FStandardRoutes = New AvailableStandardRoutes(BaseSettings.FStandardRoutes, Node.<StandardRoutes>.FirstOrDefault())
            FWizards = New AvailableWizards(BaseSettings.FWizards, Node.<Wizards>.FirstOrDefault())
            FReports = New AvailableReports(BaseSettings.FReports, Node.<Reports>.FirstOrDefault())
        Else
            FReferences = New AvailableReferences(Nothing, Nothing)
            FEDocTypes = New AvailableEDocTypes(Nothing, Nothing)
            FEDocKinds = New AvailableEDocKinds(Nothing, Nothing)
            FStandardRoutes = New AvailableStandardRoutes(Nothing, Nothing)
            FWizards = New AvailableWizards(Nothing, Nothing)
            FReports = New AvailableReports(Nothing, Nothing)
        End If
    End Sub


    ''' <summary>
    ''' Layers Node over the current collections, using them as the base of new ones. Nothing leaves
    ''' everything unchanged.
    ''' </summary>
    Public Sub AddRange(ByVal Node As XElement)
        If Node IsNot Nothing Then
            ' Each call stacks another layer. Calling AddRange with node A and then node B gives B
            ' over A over whatever the constructor built. The six collections do not depend on
            ' each other.
            FReferences = New AvailableReferences(FReferences, Node.<References>.FirstOrDefault())
            FEDocTypes = New AvailableEDocTypes(FEDocTypes, Node.<EDocTypes>.FirstOrDefault())
            FEDocKinds = New AvailableEDocKinds(FEDocKinds, Node.<EDocKinds>.FirstOrDefault())
            FStandardRoutes = New AvailableStandardRoutes(FStandardRoutes, Node.<StandardRoutes>.FirstOrDefault())
            FWizards = New AvailableWizards(FWizards, Node.<Wizards>.FirstOrDefault())
            FReports = New AvailableReports(FReports, Node.<Reports>.FirstOrDefault())
        End If
    End Sub
    ''' <summary>
    ''' For references with the same name, HandleEvents and AccessMode keep the higher underlying
    ''' enum value, so enum order decides which wins. In every other category the existing same-name
    ''' item is kept as is, and only new names are added.
    ''' </summary>
    Public Sub AddRange(ByVal List As AvailableObjectsSettings)
        ' Returning here also leaves RemainsAccessMode below untouched.
        If List Is Nothing Then Return
        If List.FReferences IsNot Nothing AndAlso List.FReferences.Values.Count > 0 Then
            For Each Item As AvailableReference In List.FReferences.Values
                ' A Nothing result from the name lookup is taken to mean the name is new to this
                ' list.
                Dim FindItem As AvailableReference = FReferences(Item.Name)
                If FindItem IsNot Nothing Then
                    ' An unset incoming HandleEvents never changes the existing one.
                    If Item.IsHandleEventsSet Then
                        If FindItem.IsHandleEventsSet Then
                            ' When both sides are set, the result is whichever HandleEvents has
                            ' the larger underlying integer. When only the incoming side is set,
                            ' its value is taken as is and the existing item becomes marked as
                            ' set.
                            FindItem.HandleEvents = CType(Math.Max(CType(FindItem.HandleEvents, Integer), CType(Item.HandleEvents, Integer)), HandleEvents)
                        Else
                            FindItem.HandleEvents = Item.HandleEvents
                        End If
                        FindItem.IsHandleEventsSet = True
                    End If
                    ' AccessMode has no set flag. A reference whose access attribute was absent
                    ' carries Default into this comparison like any other value.
                    If FindItem.AccessMode <> Item.AccessMode Then
                        FindItem.AccessMode = CType(Math.Max(CType(FindItem.AccessMode, Integer), CType(Item.AccessMode, Integer)), ItemAccessMode)

                    End If
                Else
                    ' A copy, so raising it later changes this list only, not the extension's own item.
                    FReferences.Add(Item.Copy())
                End If
            Next
        End If
        ' Runs even when the other list has no reference items, so List.FReferences must not be
        ' Nothing.
        FReferences.RemainsAccessMode = CType(Math.Max(CType(FReferences.RemainsAccessMode, Integer), CType(List.FReferences.RemainsAccessMode, Integer)), ItemAccessMode)
        ' The incoming items are passed to Add as they are, without the Copy used for references
        ' above.
        If List.FEDocTypes IsNot Nothing AndAlso List.FEDocTypes.Values.Count > 0 Then
            For Each Item As AvailableEDocType In List.FEDocTypes.Values
                Dim FindItem As AvailableEDocType = FEDocTypes(Item.Name)
                ' A matching name leaves the existing entry untouched, including its IsEvents and
                ' DefaultView.
                If FindItem IsNot Nothing Then
                Else
                    FEDocTypes.Add(Item)
                End If
            Next
        End If
        If List.FEDocKinds IsNot Nothing AndAlso List.FEDocKinds.Values.Count > 0 Then
            ' Edoc kinds, standard routes and wizards only need the name lookup. Each found item
            ' is typed as SettingsItem because nothing on it is read.
            For Each Item As AvailableObject In List.FEDocKinds.Values
                Dim FindItem As SettingsItem = FEDocKinds(Item.Name)
                If FindItem IsNot Nothing Then
                Else
                    FEDocKinds.Add(Item)
                End If
            Next
        End If
        If List.FStandardRoutes IsNot Nothing AndAlso List.FStandardRoutes.Values.Count > 0 Then
            For Each Item As AvailableObject In List.FStandardRoutes.Values
                Dim FindItem As SettingsItem = FStandardRoutes(Item.Name)
                If FindItem IsNot Nothing Then
                Else
                    FStandardRoutes.Add(Item)
                End If
            Next
        End If
        If List.FWizards IsNot Nothing AndAlso List.FWizards.Values.Count > 0 Then
            For Each Item As AvailableObject In List.FWizards.Values
                Dim FindItem As SettingsItem = FWizards(Item.Name)
                If FindItem IsNot Nothing Then
                Else
                    FWizards.Add(Item)
                End If
            Next
        End If
        If List.FReports IsNot Nothing AndAlso List.FReports.Values.Count > 0 Then
            ' The loop variable is AvailableReport, so each value in the incoming reports
            ' collection must convert to that type, or the loop throws.
            For Each Item As AvailableReport In List.FReports.Values
                Dim FindItem As SettingsItem = FReports(Item.Name)
                If FindItem IsNot Nothing Then
                Else
                    FReports.Add(Item)
                End If
            Next
        End If
    End Sub
End Class

''' <summary>
''' A reference entry with three-state event handling, an access mode, lock and extra-settings
''' flags, and a default view. AddRange(List) raises HandleEvents, IsHandleEventsSet and AccessMode
''' on matching entries in place.
''' </summary>
Public Class AvailableReference
    Inherits AvailableObject

    Private FHandleEvents As HandleEvents
    Public Property HandleEvents() As HandleEvents
        Get
            Return FHandleEvents
        End Get
        Friend Set(ByVal value As HandleEvents)
            FHandleEvents = value
        End Set
    End Property
    Private FIsHandleEventsSet As Boolean
    ''' <summary>
    ''' Tells AddRange(List) whether HandleEvents came from a recognised events attribute or is only
    ''' the constructor's default.
    ''' </summary>
    Public Property IsHandleEventsSet() As Boolean
        Get
            Return FIsHandleEventsSet
        End Get
        Friend Set(ByVal value As Boolean)
            FIsHandleEventsSet = value
        End Set
    End Property
    Private FIsUseGlobalLock As Boolean
    Public Property IsUseGlobalLock() As Boolean
        Get
            Return FIsUseGlobalLock
        End Get
        Friend Set(ByVal value As Boolean)
            FIsUseGlobalLock = value
        End Set
    End Property
    Private FIsAdditionalSettingsAvailable As Boolean
    ''' <summary>
    ''' Unlike the other properties here, this setter is Public, so code outside the assembly can
    ''' change the flag after loading.
    ''' </summary>
    Public Property IsAdditionalSettingsAvailable() As Boolean
        Get
            Return FIsAdditionalSettingsAvailable
        End Get
        Set(ByVal value As Boolean)
            FIsAdditionalSettingsAvailable = value
        End Set
    End Property
    Private FAccessMode As ItemAccessMode
    Public Property AccessMode() As ItemAccessMode
        Get
            Return FAccessMode
        End Get
        Friend Set(ByVal value As ItemAccessMode)
            FAccessMode = value
        End Set
    End Property
    Private FDefaultView As String
    Public ReadOnly Property DefaultView() As String
        Get
            Return FDefaultView
        End Get
    End Property


    ''' <summary>
    ''' MemberwiseClone makes a new object of the same runtime type with every field copied,
    ''' including the name and visibility held in the base classes. AddRange(List) uses it so that
    ''' later merges change only this list's entry.
    ''' </summary>
    Friend Function Copy() As AvailableReference
        Return DirectCast(MemberwiseClone(), AvailableReference)
    End Function

    Friend Sub New(ByVal Node As XElement)
        MyBase.New(Node)
        FHandleEvents = TelreLor.WebAccess.Settings.HandleEvents.True
        FIsHandleEventsSet = False
        ' Full is always replaced by the access parsing at the end of this constructor.
        FAccessMode = ItemAccessMode.Full
        ' Matching is case-insensitive. An unrecognised value acts like an absent one: True, and
        ' not marked as set, so it cannot win a merge.
        If Not String.IsNullOrEmpty(Node.@events) Then
            ' For example, events="editOnly" upper-cases to EDITONLY, giving EditOnly marked as
            ' set. events="yes" falls through to the last branch.
            Dim handleEvetsStr As String = Node.@events.ToUpper()
            If handleEvetsStr = "FALSE" Then
                FHandleEvents = TelreLor.WebAccess.Settings.HandleEvents.[False]
                FIsHandleEventsSet = True
            ElseIf handleEvetsStr = "TRUE" Then
                FHandleEvents = TelreLor.WebAccess.Settings.HandleEvents.True
                FIsHandleEventsSet = True
            ElseIf handleEvetsStr = "EDITONLY" Then
                FHandleEvents = TelreLor.WebAccess.Settings.HandleEvents.EditOnly
                FIsHandleEventsSet = True
            Else
                FHandleEvents = TelreLor.WebAccess.Settings.HandleEvents.True
                FIsHandleEventsSet = False
            End If
        End If
        ' Lock and additional-settings flags use IsAttributeTrue, the same helper
        ' AvailableEDocType uses for events.
        FIsUseGlobalLock = IsAttributeTrue(Node.@usegloballock)
        FIsAdditionalSettingsAvailable = IsAttributeTrue(Node.@additionalsettingsavailable)
        ' An absent defaultview becomes "", never Nothing.
        FDefaultView = If(Node.@defaultview, "")
        ' No access attribute gives Default; READONLY and FULL map directly; any other text gives
        ' None.
        If String.IsNullOrEmpty(Node.@access) Then
            FAccessMode = ItemAccessMode.Default
        Else
            ' For example, access="readonly" gives ReadOnly, access="write" gives None, and
            ' access="" gives Default, the same as no attribute.
            Dim accessShortCode As String = Node.@access.ToUpper
            If accessShortCode = "READONLY" Then
                FAccessMode = ItemAccessMode.ReadOnly
            ElseIf accessShortCode = "FULL" Then
                FAccessMode = ItemAccessMode.Full
            Else
                FAccessMode = ItemAccessMode.None
            End If
        End If
    End Sub
End Class
End Namespace
