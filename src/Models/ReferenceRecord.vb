' Data-contract models for a reference record: ID, editability, display name and requisites, plus
' twelve detail tables of numbered rows that each hold requisites.
Imports System.Runtime.Serialization
Imports TelreLor.WebAccess.API

Namespace Models
<DataContract()>
Public Class DetailRecord

    <DataMember()> Public Number As Integer
    <DataMember()> Public Requisites As New List(Of Requisite)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' CInt throws on a non-numeric string.
    ''' </summary>
    Public Sub New(ByVal aNumber As String)
        Me.New()
        Me.Number = CInt(aNumber)
    End Sub

End Class

<DataContract()>
Public Class ReferenceRecord

    <DataMember()> Public ID As Integer
    <DataMember()> Public IsEditable As Boolean
    <DataMember()> Public Requisites As New List(Of Requisite)
    ''' <summary>
    ''' Details(11) gives indices 0 through 11, which is twelve lists. The parameterless constructor
    ''' fills every slot with an empty list.
    ''' </summary>
    <DataMember()> Public Details(11) As List(Of DetailRecord)
    <DataMember()> Public DisplayName As String

    Public Sub New()
        For i As Integer = 0 To 11
            Me.Details(i) = New List(Of DetailRecord)()
        Next
    End Sub

    ''' <summary>
    ''' Chains to the parameterless constructor first so the detail lists exist. CInt throws on
    ''' non-numeric input.
    ''' </summary>
    Public Sub New(ByVal aID As String)
        Me.New()
        Me.ID = CInt(aID)
    End Sub

End Class

End Namespace
