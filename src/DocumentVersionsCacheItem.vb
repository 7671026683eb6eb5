' Holds a set of document version models with a modification date and a flag saying whether the
' set is the full version list, and serializes itself through ISerializable. GetObjectData writes
' a count, the date, the flag and each model under an indexed key, and the protected constructor
' reads the same keys back.
Imports System.Runtime.Serialization
Imports TelreLor.WebAccess.Models

<Serializable>Public Class DocumentVersionsCacheItem
    Inherits BaseCacheItem
    Implements ISerializable


    ''' <summary>
    '''  Collection of document version models.
    ''' </summary>
    Public Versions As IEnumerable(Of EDocumentVersionModel)
    Public IsFullVersionList As Boolean

    ''' <summary>
    '''  Constructs new instance for given document versions.
    ''' </summary>
    ''' <param name="DocumentVersions">Document version models.</param>
    ''' <param name="Modified">Modify date of corresponing system objectys.</param>
    Sub New(ByVal DocumentVersions As IEnumerable(Of EDocumentVersionModel), Modified As DateTime, IsFullVersionList As Boolean)
        Versions = DocumentVersions
        ModifyDate = Modified
        Me.IsFullVersionList = IsFullVersionList
    End Sub

    ''' <summary>
    '''  Constructor used for serialization purposes.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        'Deserializing
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        ' GetValue returns Object, so the count is converted back to Integer, and the list is then
        ' sized to it.
        Dim VersionCount As Integer = Fix(info.GetValue("VersionCount", GetType(Integer)))
        Dim Versions As New List(Of EDocumentVersionModel)(VersionCount)

        ModifyDate = CDate(info.GetValue("Modified", GetType(DateTime)))
        IsFullVersionList = info.GetValue("IsFullVersionList", GetType(Boolean))

        ' Keys run from "Version#0" to "Version#" & (count - 1), the scheme GetObjectData writes.
        ' A count of 0 gives an empty list, and the result is always a List whatever type was
        ' serialized.
        For i As Integer = 0 To VersionCount - 1
            Dim Version = DirectCast(info.GetValue("Version#" & i.ToString(), GetType(EDocumentVersionModel)), EDocumentVersionModel)
            Versions.Add(Version)
        Next
        Me.Versions = Versions
    End Sub

    <Security.Permissions.SecurityPermission(
       Security.Permissions.SecurityAction.LinkDemand,
       Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        'Serializing
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If
        Dim VersionIndex = 0
        ' Versions is enumerated twice, once by Count and once by the loop, so both passes must
        ' see the same items for the count to match the keys written.
        info.AddValue("VersionCount", Versions.Count)
        info.AddValue("Modified", ModifyDate)
        info.AddValue("IsFullVersionList", IsFullVersionList)
        For Each Version In Versions
            info.AddValue("Version#" & VersionIndex.ToString(), Version)
            VersionIndex += 1
        Next
    End Sub

End Class
