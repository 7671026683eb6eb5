Imports TelreLor.WebAccess.API
Imports System.Web.Script.Serialization
Imports System.Web

Namespace Models
Partial Public Class Link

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

End Class
End Namespace
