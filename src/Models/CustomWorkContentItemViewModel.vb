' Extends the content item model with a work item's state and encryption settings. These are
' filled from either a live work object or a query row, after the base constructor has loaded the
' common fields and requisites.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Settings
Imports SBRSE
Imports SBRSE.Constants
Imports SBRSE.Management.Utilities
Imports SBRSE.Data
Imports SBRSE.Data.Utilities

Namespace Models
    <Serializable> _
    Public MustInherit Class CustomWorkContentItemViewModel
        Inherits BaseContentItemViewModel

        Public State As CustomWork.WorkState
        Public EncryptionType As EncryptionType
        Public EncryptionPluginName As String
        Public EncryptionPluginVersion As String

        Public Sub New(ByVal BaseObject As BaseDataObject, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(BaseObject, RequisitesForLoad)
            ' DirectCast requires BaseObject to be a CustomWork; any other type throws
            ' InvalidCastException.
            With DirectCast(BaseObject, CustomWork)
                State = .State
                EncryptionType = .EncryptionType
                EncryptionPluginName = .EncryptionPluginName
                EncryptionPluginVersion = .EncryptionPluginVersion
            End With
        End Sub

        Public Sub New(Row As DataRow, RequisitesForLoad As IEnumerable(Of String), Factory As BaseDataObjectFactory)
            MyBase.New(Row, RequisitesForLoad, Factory)
            ' The row must include the encode type column.
            EncryptionType = EncodeTypeConv.FromString(Row(CustomWorkRequisites.REQ_ENCODE_TYPE))
            ' The plugin name and version are read only for encrypted rows, and unencrypted rows
            ' get empty strings. A DBNull version also becomes empty.
            If EncryptionType <> EncryptionType.None Then
                EncryptionPluginName = Row(CustomWorkRequisites.REQ_SESSION_KEY_PLUGIN_NAME)
                EncryptionPluginVersion = If(Row.IsNull(CustomWorkRequisites.REQ_SESSION_KEY_PLUGIN_VERSION), "", Row(CustomWorkRequisites.REQ_SESSION_KEY_PLUGIN_VERSION))
            Else
                EncryptionPluginName = ""
                EncryptionPluginVersion = ""
            End If
        End Sub

    End Class
End Namespace
