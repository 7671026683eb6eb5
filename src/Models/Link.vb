Imports TelreLor.WebAccess.API
Imports System.Web.Script.Serialization
Imports System.Web

Namespace Models
Public Class Link

    ''' <summary>
    ''' Идентификатор обьекта
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ID As Integer

    ''' <summary>
    ''' Тип обьекта на клиенте.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Kind As String


    ''' <summary>
    ''' Код справочника.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CompCode As String

    Sub New()

    End Sub

    Sub New(ByVal ID As Integer, ByVal Kind As String, ByVal CompCode As String)
        Me.ID = ID
        Me.CompCode = CompCode
        Me.Kind = Kind
    End Sub

End Class
End Namespace
