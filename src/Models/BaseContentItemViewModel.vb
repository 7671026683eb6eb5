' Defines the serializable view models for items shown in content lists and the requisite values
' carried with each item. BaseContentItemViewModel is filled either from a live data object or
' from a DataRow of a query result. Both paths copy the common fields and then fill Requisites
' with only the requisite names passed in. ContentItemRequisiteViewModel holds one requisite's raw
' value and its display text. It resolves reference values (users, groups, standard routes, and
' document card types, kinds, editors and templates) through the web session context.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.API.Exceptions
Imports SBRSE
Imports SBRSE.Constants
Imports SBRSE.Data
Imports SBRSE.Exceptions
Imports SBRSE.Management

Namespace Models
    <Serializable> _
    Public MustInherit Class BaseContentItemViewModel
        Inherits BaseObjectModel

        Public SubType As Integer
        Public Name As String
        Public SearchRank As Integer
        ''' <summary>
        ''' Defaults to None, which stays in place when the row constructor finds no status column.
        ''' </summary>
        Public Status As UserObjectStatus = UserObjectStatus.None
        Public Author As String
        Public AuthorFullName As String
        Public Created As Date
        Public Modified As Date
        ''' <summary>
        ''' Keyed by requisite name and holding only requested requisites that could be read, so a
        ''' requested name may be absent.
        ''' </summary>
        Public Requisites As Dictionary(Of String, ContentItemRequisiteViewModel)

        ''' <summary>
        ''' Builds the model from a loaded object; Author and AuthorFullName stay Nothing when the
        ''' object has no author.
        ''' </summary>
        Public Sub New(ByVal BaseObject As BaseDataObject, ByVal RequisitesForLoad As IEnumerable(Of String))
            MyBase.New(BaseObject)
            With BaseObject
                SubType = .SubType
                Name = .Name
                SearchRank = .SearchRank
                Status = .Status
                Created = .Created
                Modified = .Modified

                Author = If(.Author Is Nothing, Nothing, .Author.Name)
                AuthorFullName = If(.Author Is Nothing, Nothing, .Author.FullName)

                Requisites = New Dictionary(Of String, ContentItemRequisiteViewModel)
                ' A requested requisite is skipped silently when looking it up or building its
                ' view model raises RequisiteNotFoundException or InternalException. Requisites
                ' may therefore hold fewer entries than RequisitesForLoad, and a repeated name
                ' overwrites the earlier entry.
                For Each ReqName As String In RequisitesForLoad
                    Try
                        Requisites(ReqName) = New ContentItemRequisiteViewModel(.Requisites(ReqName))
                    Catch ex As RequisiteNotFoundException
                    Catch ex As InternalException
                    End Try
                Next
            End With
        End Sub

        ''' <summary>
        ''' Builds the model from a query row; Factory supplies the content type for the base
        ''' constructor and the header-section requisite descriptions used below.
        ''' </summary>
        Public Sub New(Row As DataRow, RequisitesForLoad As IEnumerable(Of String), Factory As BaseDataObjectFactory)
            MyBase.New(Row, Factory.ContentType)
            SearchRank = 0 'пока что...
            ' Status is set only when the row has a status column, and a DBNull status maps to
            ' None.
            If Row.Table.Columns.Contains(EDMSEntityRequisites.REQ_STATUS) Then
                If Row.IsNull(EDMSEntityRequisites.REQ_STATUS) Then
                    Status = UserObjectStatus.None
                Else
                    Status = UserMarkConv.FromString(Row(EDMSEntityRequisites.REQ_STATUS))
                End If
            End If
            Dim dcs As DataColumnCollection = Row.Table.Columns
            Requisites = New Dictionary(Of String, ContentItemRequisiteViewModel)
            For Each ReqName As String In RequisitesForLoad
                Try
                    ' A name is kept if the factory describes it or the row has a column of that
                    ' name, and an undescribed column gets type Unknown. Any exception for one
                    ' name, such as Row.IsNull on a missing column, drops just that name.
                    Dim rd As RequisiteDescription = Factory.RequisitesDescriptions(ReqName, RequisiteDescription.RequisiteSectionNumber.Header)
                    Dim rt As RequisiteDescription.RequisiteType = If(rd Is Nothing, RequisiteDescription.RequisiteType.Unknown, rd.Type)
                    If rd IsNot Nothing OrElse dcs.Contains(ReqName) Then
                        Dim req As New ContentItemRequisiteViewModel(rt, ReqName, Row.IsNull(ReqName))
                        If Not req.IsNull Then
                            req.Value = Row(ReqName)
                            Try
                                ' Extended strings, references and undescribed columns take their
                                ' text from a companion display-text column whose name is derived
                                ' from the requisite name, and DBNull there gives an empty string.
                                ' Other types show the raw value's ToString, e.g. an integer 42
                                ' becomes "42".
                                If req.Type = RequisiteDescription.RequisiteType.ExtendedString OrElse req.Type = RequisiteDescription.RequisiteType.Reference OrElse rd Is Nothing Then
                                    Dim strFieldName As String = SBRSE.Management.Utilities.GetDisplayTextRequisiteFieldName(ReqName)
                                    req.DisplayValue = If(Row.IsNull(strFieldName), "", Row(strFieldName))
                                Else
                                    req.DisplayValue = req.Value.ToString
                                End If
                            Catch ex As Exception
                                ' If reading the display text fails, the requisite is still kept,
                                ' with an empty display text.
                                req.DisplayValue = ""
                            End Try
                        End If
                        Requisites(ReqName) = req
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

    End Class

    ''' <summary>
    ''' One requisite's type, name, null flag, raw value and display text; for a null requisite
    ''' Value is Nothing and DisplayValue is an empty string.
    ''' </summary>
    <Serializable> _
    Public Class ContentItemRequisiteViewModel

        Public Type As RequisiteDescription.RequisiteType
        Public Name As String
        Public IsNull As Boolean
        Public Value As Object
        Public DisplayValue As String

        ''' <summary>
        ''' Builds from an API requisite; for a non-null requisite Req.Description must be set,
        ''' since its ReferenceName is read.
        ''' </summary>
        Public Sub New(Req As API.Requisite)
            Name = Req.Name
            Type = Req.Type
            IsNull = Req.IsNull
            If Req.IsNull Then
                Value = Nothing
                DisplayValue = ""
            Else
                Value = Req.Value
                DisplayValue = ""
                ' Reference names are compared case-insensitively via ToUpper. For the listed
                ' system references the raw value is used as an ID and looked up, and DisplayValue
                ' stays empty when the lookup finds nothing.
                Select Case Req.Description.ReferenceName.ToUpper
                    Case UsersReference.REFERENCE_NAME.ToUpper
                        Dim User As User = WebSession.Context.Users.GetUserByID(Req.Value)
                        If User IsNot Nothing Then
                            DisplayValue = User.FullName
                        End If

                    Case UserGroupsReference.REFERENCE_NAME.ToUpper
                        Dim Group As Group = WebSession.Context.Users.GetGroupByID(Req.Value)
                        If Group IsNot Nothing Then
                            DisplayValue = Group.FullName
                        End If

                    Case StandardRoutesReference.REFERENCE_NAME.ToUpper
                        Dim Route = WebSession.Context.Tasks.StandardRoute(Req.Value)
                        If Route IsNot Nothing Then
                            DisplayValue = Route.Name
                        End If

                    Case DocumentCardTypesReference.REFERENCE_NAME.ToUpper
                        ' The card type is found by scanning the DocumentCardTypes collection for
                        ' the first matching ID.
                        Dim CardType = (From CT As EDocumentCardType In WebSession.Context.EDocuments.DocumentCardTypes Where CT.ID = Req.Value).FirstOrDefault
                        If CardType IsNot Nothing Then
                            DisplayValue = CardType.Caption
                        End If

                    Case DocumentKindsReference.REFERENCE_NAME.ToUpper
                        Dim Kind = WebSession.Context.EDocuments.DocumentKindByID(Req.Value)
                        If Kind IsNot Nothing Then
                            DisplayValue = Kind.Name
                        End If

                    Case DocumentEditorsReference.REFERENCE_NAME.ToUpper
                        Dim Editor = WebSession.Context.EDocuments.DocumentEditorByID(Req.Value)
                        If Editor IsNot Nothing Then
                            DisplayValue = Editor.Name
                        End If

                    Case DocumentTemplatesReference.REFERENCE_NAME.ToUpper
                        Dim Template = WebSession.Context.EDocuments.DocumentTemplateByID(Req.Value)
                        If Template IsNot Nothing Then
                            DisplayValue = Template.Name
                        End If

                    Case Else
                        ' Any other requisite keeps the display text the requisite itself
                        ' provides.
                        DisplayValue = Req.DisplayValue
                End Select
            End If
        End Sub

        ''' <summary>
        ''' The row constructor uses this one and assigns Value and DisplayValue itself afterwards
        ''' for non-null requisites.
        ''' </summary>
        Public Sub New(Type As RequisiteDescription.RequisiteType, Name As String, IsNull As Boolean)
            Me.Name = Name
            Me.Type = Type
            Me.IsNull = IsNull
            If IsNull Then
                Me.Value = Nothing
                Me.DisplayValue = ""
            Else
                Me.Value = Value
                Me.DisplayValue = DisplayValue
            End If
        End Sub

    End Class
End Namespace
