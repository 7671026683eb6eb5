Imports System

''' <summary>
''' Holds the PageName and AlwaysOpenAsISBFile values given to the constructor. It may be applied to
''' any target.
''' </summary>
<AttributeUsage(AttributeTargets.All)>
Public Class SiteCompTypeAttribute : Inherits Attribute
    Public PageName As String
    Public AlwaysOpenAsISBFile As Boolean

    Public Sub New(ByVal PageName As String, ByVal AlwaysOpenAsISBFile As Boolean)
        Me.PageName = PageName
        Me.AlwaysOpenAsISBFile = AlwaysOpenAsISBFile
    End Sub
End Class
