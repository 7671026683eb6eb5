' Builds history record models from a document's history, newest first, because the comparison
' negates the ActionDate comparison. RealCount keeps the full entry count even when Records is cut
' short.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management

Namespace Models
Public Class EDocumentHistoryList
    Private Const MAX_ROWS As Integer = 16
    Public Records As EDocumentHistoryRecord()

    Public RealCount As Integer

    Public Sub New(ByVal EDoc As EDocument, Optional ByVal ShowAll As Boolean = True)
        Dim SortedHistory As New List(Of EDocumentHistoryEntry)(EDoc.DocumentHistory)
        SortedHistory.Sort(Function(X As EDocumentHistoryEntry, Y As EDocumentHistoryEntry) (-X.ActionDate.CompareTo(Y.ActionDate)))
        RealCount = SortedHistory.Count
        Dim TmpRecords As New List(Of EDocumentHistoryRecord)
        Dim i = 0
        For Each Hr In SortedHistory
            TmpRecords.Add(New EDocumentHistoryRecord(Hr))
            i = i + 1
            ' The list is cut short only for mobile clients with ShowAll False; for example, 20
            ' entries stop after the 16th add, giving 16 Records and a RealCount of 20.
            If Utils.IsMobile() AndAlso Not ShowAll AndAlso (i >= MAX_ROWS) Then
                Exit For
            End If
        Next
        Records = TmpRecords.ToArray()
    End Sub

End Class


End Namespace
