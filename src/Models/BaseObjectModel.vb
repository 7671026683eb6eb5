' A serializable model carrying an object's ID, type and new-record flag. It can be filled from
' explicit values, from an API data object, or from a data row's ID column, with the row form
' treated as not new. Serialize turns the whole instance, including any subclass fields, into JSON
' through Utils.ToJSON.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management
Imports SBRSE

Namespace Models
    <Serializable()> _
    Public Class BaseObjectModel
        Implements IDataObjectModel

        Public ReadOnly Property Type As ObjectType Implements IDataObjectModel.Type
            Get
                Return FType
            End Get
        End Property

        Private FType As ObjectType

        Protected FID As Integer
        Public ReadOnly Property ID As Integer Implements API.IDataObjectModel.ID
            Get
                Return FID
            End Get
        End Property
        Public IsNew As Boolean

        Sub New(ID As Integer, Type As ObjectType)

            Me.FID = ID
            Me.IsNew = False
            Me.FType = Type

        End Sub

        Sub New(ByVal BaseObject As BaseDataObject)
            Me.FID = BaseObject.ID
            Me.IsNew = BaseObject.IsNew
            Me.FType = BaseObject.Type
        End Sub

        Sub New(ByVal Row As DataRow, Type As ObjectType)
            ' The ID column value is converted implicitly to Integer. A DBNull or non-numeric
            ' value makes this conversion throw.
            Me.FID = Row(SBRSE.Constants.MainSectionRequisites.REQ_ID)
            Me.IsNew = False
            Me.FType = Type
        End Sub

        Public Function Serialize() As String Implements API.IDataObjectModel.Serialize
            Return Utils.ToJSON(Me)
        End Function

    End Class
End Namespace
