' Data-contract triple of name, value and display value for a requisite, built directly or copied
' from an API requisite.
Imports System.Runtime.Serialization
Imports TelreLor.WebAccess.API
Imports System
Imports TelreLor.WebAccess.Management

Namespace Models
<DataContract()>
Public Class Requisite

    <DataMember()> Public Name As String
    <DataMember()> Public Value As String
    <DataMember()> Public DisplayValue As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' DisplayValue defaults to an empty string when not given.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal aValue As String, Optional ByVal aDisplayValue As String = "")
        Me.Name = aName
        Me.Value = aValue
        Me.DisplayValue = aDisplayValue
    End Sub

    Public Sub New(ByVal Requisite As API.Requisite)
        Me.Name = Requisite.Name
        ' A null API requisite yields empty strings for both Value and DisplayValue, so this path
        ' never leaves them Nothing.
        If Not Requisite.IsNull Then
            Me.DisplayValue = Requisite.DisplayValue
            Me.Value = Requisite.Value
        Else
            Me.Value = String.Empty
            Me.DisplayValue = String.Empty
        End If
    End Sub

End Class

End Namespace
