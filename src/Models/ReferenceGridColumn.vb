' Describes one reference grid column: caption, the requisite code it shows, position, visibility,
' width, sort state and direction, and a stored flag.
Namespace Models
Public Class ReferenceGridColumn

    Public ColumnName As String
    Public RequisiteCode As String
    Public Index As Integer
    Public IsVisible As Boolean
    Public Width As Integer
    Public IsSorting As Boolean
    Public SortDirection As String
    Public IsStored As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' When omitted, SortDirection defaults to an empty string and IsStored to True. The
    ''' parameterless constructor leaves IsStored False, so the two paths differ.
    ''' </summary>
    Public Sub New(ByVal ColumnName As String, ByVal RequisiteCode As String, ByVal Index As Integer, ByVal IsVisible As Boolean, ByVal Width As Integer, ByVal IsSorting As Boolean, Optional ByVal SortDirection As String = "", Optional ByVal IsStored As Boolean = True)
        Me.ColumnName = ColumnName
        Me.RequisiteCode = RequisiteCode
        Me.Index = Index
        Me.IsVisible = IsVisible
        Me.Width = Width
        Me.IsSorting = IsSorting
        Me.SortDirection = SortDirection
        Me.IsStored = IsStored
    End Sub


End Class
End Namespace
