' Turns data objects into content view models, attaching only the requisite values that the
' configured columns for each object type need. CreateContentModels walks a sequence and calls
' CreateContentModel for each item. CreateContentModel asks GetRequisitesForLoad for the requisite
' names and hands them, with the object, to the session's model factory. GetRequisitesForLoad
' builds the name list once per object type from the column settings and keeps it in a shared
' concurrent dictionary. Later calls for that type return the cached list rather than rereading
' the settings.
Imports System.Collections.Concurrent
Imports TelreLor.WebAccess.API
Imports SBRSE

Public Class ContentModelBuilder

    ''' <summary>
    ''' Cache keyed by object type and shared by all callers and threads; nothing in this class
    ''' removes or refreshes entries.
    ''' </summary>
    Private Shared FRequisitesForStoreInModel As New ConcurrentDictionary(Of ObjectType, List(Of String))

    Public Shared Function CreateContentModels(ByVal Contents As IEnumerable(Of BaseDataObject)) As IEnumerable(Of Models.BaseContentItemViewModel)
        ' A Nothing input yields an empty sequence, and items for which the factory returns
        ' Nothing are dropped, so the result can be shorter than the input.
        If Contents Is Nothing Then
            Return Enumerable.Empty(Of Models.BaseContentItemViewModel)()
        End If
        Dim BaseContentItemViewModels As New List(Of Models.BaseContentItemViewModel)
        For Each C As BaseDataObject In Contents
            Dim Model As Models.BaseContentItemViewModel = CreateContentModel(C)
            If Model IsNot Nothing Then
                BaseContentItemViewModels.Add(Model)
            End If
        Next
        Return BaseContentItemViewModels.AsEnumerable
    End Function

    Public Shared Function CreateContentModel(ByVal Obj As BaseDataObject) As Models.BaseContentItemViewModel
        ' Obj.Type picks the column profile that decides which requisites are loaded into the
        ' model.
        Dim AttachedRequisites As IEnumerable(Of String) = GetRequisitesForLoad(Obj.Type)
        Return WebSession.ModelFactory.GetObjectModel(Obj, ModelType.Content, AttachedRequisites)
    End Function

    Public Shared Function GetRequisitesForLoad(ByVal Type As ObjectType) As IEnumerable(Of String)

        ' Two threads may both build the list here, but TryAdd keeps only the first, and
        ' TryGetValue below then returns that stored list to both.
        If Not FRequisitesForStoreInModel.ContainsKey(Type) Then
            Dim ProfileColumns As Hashtable
            Select Case Type
                Case ObjectType.EDocument
                    ProfileColumns = Settings.ColumnSettings.EDocumentColumns
                Case ObjectType.Folder
                    ProfileColumns = Settings.ColumnSettings.FolderColumns
                Case ObjectType.Job
                    ProfileColumns = Settings.ColumnSettings.JobColumns
                Case ObjectType.Task
                    ProfileColumns = Settings.ColumnSettings.TaskColumns
                Case ObjectType.ReferenceItem
                    ProfileColumns = Settings.ColumnSettings.ReferenceColumns
                ' Any type not listed above falls back to the universal folder column profile.
                Case Else
                    ProfileColumns = Settings.ColumnSettings.UniversalFolderColumns
            End Select
            FRequisitesForStoreInModel.TryAdd(Type, GetRequisitesForColumns(ProfileColumns))
        End If

        Dim RequisitesForLoad As List(Of String) = Nothing
        ' After the add above this lookup normally succeeds; the empty sequence covers a missing
        ' entry.
        If FRequisitesForStoreInModel.TryGetValue(Type, RequisitesForLoad) Then
            Return RequisitesForLoad
        Else
            Return Enumerable.Empty(Of String)
        End If

    End Function

    ''' <summary>
    ''' Collects each column's requisite name once, in the Hashtable's enumeration order, skipping
    ''' columns with no requisite; e.g. columns bound to A, B, A and an empty one yield [A, B].
    ''' Every value must be a ColumnDescribe or the cast throws.
    ''' </summary>
    Private Shared Function GetRequisitesForColumns(Columns As Hashtable) As List(Of String)
        Dim Requisites As New List(Of String)
        For Each Col As DictionaryEntry In Columns
            Dim ColDesc As Settings.ColumnDescribe = CType(Col.Value, Settings.ColumnDescribe)
            If Not String.IsNullOrEmpty(ColDesc.Requisite) Then
                If Not Requisites.Contains(ColDesc.Requisite) Then
                    Requisites.Add(ColDesc.Requisite)
                End If
            End If
        Next
        Return Requisites
    End Function

End Class
