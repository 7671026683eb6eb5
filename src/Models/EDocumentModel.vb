' Builds a serializable model of an electronic document. The constructor takes ID, type and lock
' from the passed document, then reads every other field from a second copy fetched by ID through
' WebSession.Context.EDocuments. The constructor leaves Versions, LastActualVersion,
' CountActiveVersions, IsSigned and Signature unset. GetVersionByNumber and GetCountActiveVersion
' both read Versions, so it must be assigned before either is called.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management
Imports SBRSE
Imports System.Text.RegularExpressions

Namespace Models
    <Serializable()> _
    Public Class EDocumentModel
        Inherits BaseLockedObject
        Public Name As String
        Public AuthorID As Integer
        Public Description As String
        Public SubType As Integer
        Public CardTypeCode As String
        Public CardTypeID As Integer
        Public CardID As Integer
        Public Encoding As API.EncryptionType
        Public EDocumentEditorID As Integer
        Public EDocKindID As Integer
        Public EDocKind As String
        Public ClientName As String
        Public IsSigned As Boolean
        Public Signature As SignType
        Public LastModifiedText As DateTime
        Public CanChange As Boolean
        Public CanRead As Boolean
        Public Code As String
        Public Created As DateTime
        Public Modified As DateTime
        Public Editor As EDocumentEditorModel
        Public PluginName As String
        Public DatabaseLock As LockModel
        Public Versions As IEnumerable(Of EDocumentVersionModel)
        Public LastActualVersion As EDocumentVersionModel
        Public AllowMultipleActiveVersions As Boolean
        Public CountActiveVersions As Integer

        ''' <summary>
        ''' Создание экземпляра документа на основе документа API.
        ''' </summary>
        ''' <param name="Doc">Документ, на основе которого создается модель.
        ''' </param>
        ''' <remarks>Метод создает объект редактора.</remarks>
        Sub New(Doc As EDocument)

            MyBase.New(Doc)
            ' All remaining fields, including DatabaseLock, come from this fetched document, not
            ' from Doc.
            Dim oldDoc As EDocument = WebSession.Context.EDocuments.GetDocumentByID(Doc.ID)

            With oldDoc
                Name = .Name
                AuthorID = If(.Author Is Nothing, 0, .Author.ID)
                CanChange = oldDoc.CanChange
                CanRead = oldDoc.CanRead
                CardID = oldDoc.CardType.ID
                CardTypeCode = oldDoc.CardType.Code
                CardTypeID = oldDoc.CardType.TypeID
                Code = oldDoc.Code
                [Created] = oldDoc.Created
                Modified = oldDoc.Modified
                Description = oldDoc.Description
                ' A document without a kind gets an empty kind name and ID 0, and it allows
                ' multiple active versions.
                If oldDoc.Kind Is Nothing Then
                    EDocKind = ""
                    EDocKindID = 0
                    AllowMultipleActiveVersions = True
                Else
                    EDocKind = oldDoc.Kind.Name
                    EDocKindID = oldDoc.Kind.ID
                    AllowMultipleActiveVersions = oldDoc.Kind.AllowMultipleActiveVersions
                End If
                If oldDoc.IsEncrypted Then
                    PluginName = If(String.IsNullOrEmpty(oldDoc.EncryptionPluginName), "", Utils.StrToBase64(oldDoc.EncryptionPluginName))
                Else
                    PluginName = ""
                End If
                Encoding = oldDoc.EncryptionType
                ' ClientName is derived from Name through GetClientName, so it is Name with the
                ' characters listed there replaced.
                ClientName = GetClientName(.Name)
                LastModifiedText = oldDoc.LastModifiedText.ToString()
                Editor = New EDocumentEditorModel(oldDoc.Editor)
                DatabaseLock = New LockModel(oldDoc.DatabaseLock)
            End With
        End Sub

        Public Function GetClientName(EDocName As Object) As String
            ' EDocName is converted implicitly to String. Backslash, pipe, slash, colon, double
            ' quote, angle brackets, asterisk, question mark, backtick, newline and semicolon each
            ' become an underscore, so "a/b:c" becomes "a_b_c". The result is then cut to 100
            ' characters.
            Dim text As String = Regex.Replace(EDocName, "[\\|/:""<>*?`\n;]", "_")
            If text.Length > 100 Then
                Return text.Substring(0, 100)
            End If
            Return text
        End Function

        Public Function GetVersionByNumber(Number As Integer) As EDocumentVersionModel
            ' Returns Nothing when no version has that number. If several versions share the
            ' number, the first in list order wins.
            Return Versions.Where(Function(ver) ver.Number = Number).FirstOrDefault()
        End Function

        Public Function GetCountActiveVersion() As Integer
            ' CurrentLifestage is stored as an Integer and compared with the Actual life stage
            ' value.
            Return Me.Versions.Where(Function(ver) ver.CurrentLifestage = EDocumentVersion.LifeStage.Actual).Count()
        End Function

    End Class
End Namespace
