' Model of a reference record. It takes ID, type and new-record flag from the record itself, and
' adds the record name, the parent reference's name as ReferenceCode, and the parent's CaptionEd
' as ReferenceCaption.
Imports TelreLor.WebAccess.API


Namespace Models
    <Serializable()> _
    Public Class ReferenceRecordModel
        Inherits BaseObjectModel
        Public ReferenceCode As String
        Public ReferenceCaption As String
        Public Name As String

        Sub New(Record As API.ReferenceRecord)
            MyBase.New(Record)
            With Record
                ReferenceCode = .ParentReference.Name
                Name = .Name
                ReferenceCaption = .ParentReference.CaptionEd
            End With
        End Sub
    End Class
End Namespace
