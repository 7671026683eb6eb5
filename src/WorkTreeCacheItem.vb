' Holds a work tree as an XML string together with its modification date, and serializes both
' under the keys "WorkTree" and "Modified". The protected constructor must read exactly the keys
' GetObjectData writes.
Imports System.Runtime.Serialization
<Serializable>Public Class WorkTreeCacheItem
    Inherits BaseCacheItem
    Implements ISerializable

    Public WorkTree As String

    Sub New(ByVal WorkTreeXml As String, Modified As DateTime)
        WorkTree = WorkTreeXml
        ModifyDate = Modified
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        'Deserializing
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If
        ' Renaming a key here or in GetObjectData breaks reading items that were serialized under
        ' the old name.
        WorkTree = CStr(info.GetValue("WorkTree", GetType(String)))
        ModifyDate = CDate(info.GetValue("Modified", GetType(DateTime)))
    End Sub

    <Security.Permissions.SecurityPermission(
          Security.Permissions.SecurityAction.LinkDemand,
          Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        'Serializing
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        info.AddValue("WorkTree", WorkTree)
        info.AddValue("Modified", ModifyDate)
    End Sub
End Class
