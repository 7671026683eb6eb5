Imports SBRSE.Constants
Imports SBRSE.Management

Namespace API

    ''' <summary>
    ''' The rows of folder contents and queries: one DataRow for each object, with the columns
    ''' the SBRSE.Constants name for its kind, each requested requisite and its display text.
    ''' </summary>
    Friend Class ContentRows

        ''' <summary>The models GetModel makes of the objects' rows, without the Nothing it returns.</summary>
        Friend Shared Function Models(Objects As IEnumerable(Of BaseDataObject), Requisites As IEnumerable(Of String),
                                      GetModel As Func(Of DataRow, ObjectType, Object)) As IEnumerable(Of IDataObjectModel)
            ' Builds one row per object through RowOf with the requested requisites, then hands
            ' the row and the object's type to GetModel. Only results that are IDataObjectModel
            ' are kept. A Nothing, or a result of another type, is dropped, so the list can be
            ' shorter than Objects.
            Dim Result As New List(Of IDataObjectModel)
            For Each Obj In Objects
                Dim Model = TryCast(GetModel(RowOf(Obj, Requisites), Obj.Type), IDataObjectModel)
                If Model IsNot Nothing Then Result.Add(Model)
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The yes value comes from Miscellaneous.YES_VALUE, while no is always the literal "N".
        ''' </summary>
        Private Shared Function YesNo(Value As Boolean) As String
            Return If(Value, Miscellaneous.YES_VALUE, "N")
        End Function

        ''' <summary>
        ''' Turns Nothing and empty text into DBNull, so the column holds a database null rather
        ''' than "". For example, "" gives DBNull and "5" stays "5". A non-string value is converted
        ''' with CStr only for the test and is returned unchanged.
        ''' </summary>
        Private Shared Function NullIfEmpty(Value As Object) As Object
            Return If(Value Is Nothing OrElse CStr(Value) = "", DBNull.Value, Value)
        End Function

        ''' <summary>
        ''' Gathers the row's values in a case-insensitive dictionary keyed by column name. The
        ''' common columns (ID, status, author and its display text) come first, then the columns of
        ''' the object's kind, then any requested requisite not yet set. Because a key set earlier
        ''' is never overwritten by the requisite loop, the kind-specific values win over raw data.
        ''' </summary>
        Friend Shared Function RowOf(Obj As BaseDataObject, Requisites As IEnumerable(Of String)) As DataRow
            Dim Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim Data = Obj.FData
            Values(MainSectionRequisites.REQ_ID) = Obj.ID
            Values(EDMSEntityRequisites.REQ_STATUS) = NullIfEmpty(Data.Value(EDMSEntityRequisites.REQ_STATUS))
            Dim Author = Obj.Author
            ' Without an author, the ID column is DBNull and the display text is "". CObj gives
            ' the If a common Object type for the DBNull and Integer branches.
            Values("Author") = If(Author Is Nothing, CObj(DBNull.Value), Author.ID)
            Values(Utilities.GetDisplayTextRequisiteFieldName("Author")) = If(Author Is Nothing, "", Author.FullName)
            Select Case Obj.Type
                Case ObjectType.EDocument
                    Dim Doc = DirectCast(Obj, EDocument)
                    Values(EDocumentRequisites.REQ_NAME) = Doc.Name
                    Values(EDocumentRequisites.REQ_CREATED) = Doc.Created
                    Values(EDocumentRequisites.REQ_MODIFIED) = Doc.Modified
                    ' Missing stored values fall back to fixed defaults for a document: encode
                    ' type "N", sign type "0" and editor 0.
                    Values(EDocumentRequisites.REQ_ENCODE_TYPE) = CStr(If(Data.Value(EDocumentRequisites.REQ_ENCODE_TYPE), "N"))
                    Values(EDocumentRequisites.REQ_SESSION_KEY_PLUGIN_NAME) = Doc.EncryptionPluginName
                    Values(EDocumentRequisites.REQ_SESSION_KEY_PLUGIN_VERSION) = NullIfEmpty(Doc.EncryptionPluginVersion)
                    Values(EDocumentRequisites.REQ_USER_OBJECT_ACCESS_RIGHTS_CODE) = Doc.RightsCode()
                    Values(EDocumentRequisites.REQ_HAS_BOUND_DOCUMENTS) = Doc.HasBoundDocuments
                    Values(EDocumentRequisites.REQ_EDITOR) = CInt(If(Data.Value(EDocumentRequisites.REQ_EDITOR), 0))
                    Dim Lock = Doc.DatabaseLock
                    ' The extractor is looked up, by the lock's user name, only for a locked
                    ' document. If that name matches no user, both the extractor and the extract
                    ' date stay DBNull even though the document is locked.
                    Dim Extractor = If(Lock.IsLocked, Obj.OwnerContext.Users.GetUserByName(Lock.LockedByUser), Nothing)
                    Values(EDocumentRequisites.REQ_EXTRACTOR) = If(Extractor Is Nothing, CObj(DBNull.Value), Extractor.ID)
                    Values(EDocumentRequisites.REQ_EXTRACT_DATE) = If(Extractor Is Nothing, CObj(DBNull.Value), Lock.LockTime)
                    Values(EDocumentRequisites.REQ_SIGN_TYPE) = CStr(If(Data.Value(EDocumentRequisites.REQ_SIGN_TYPE), "0"))
                    Values(EDocumentRequisites.REQ_KIND) = Data.Value(EDocumentRequisites.REQ_KIND)
                    Values(EDocumentRequisites.REQ_LIFE_STAGE_NAME) = CStr(If(Data.Value(EDocumentRequisites.REQ_LIFE_STAGE_NAME), ""))
                Case ObjectType.Folder
                    Dim Fol = DirectCast(Obj, Folder)
                    Values(FolderRequisites.REQ_NAME) = Fol.Name
                    Values(FolderRequisites.REQ_CREATED) = Fol.Created
                    Values(FolderRequisites.REQ_MODIFIED) = Fol.Modified
                    Values(FolderRequisites.REQ_FOLDER_TYPE) = CStr(If(Data.Value(FolderRequisites.REQ_FOLDER_TYPE), ""))
                    ' A search folder is always kind "C". Any other folder takes its stored kind,
                    ' or "M" when none is stored.
                    Values(FolderRequisites.REQ_KIND) = If(Fol.IsSearch, "C", CStr(If(Data.Value(FolderRequisites.REQ_KIND), "M")))
                    Values(FolderRequisites.REQ_HAS_SUBFOLDERS) = YesNo(Fol.HasSubFolders)
                    Values(FolderRequisites.REQ_SHOW_UNREAD) = CStr(If(Data.Value(FolderRequisites.REQ_SHOW_UNREAD), "N"))
                    Values(FolderRequisites.REQ_SHOW_COVER_ONLY) = YesNo(Fol.ShowCoverOnly)
                    ' Holds the managed folder's ID only when IsManagedFolder is set; otherwise
                    ' DBNull.
                    Values(FolderRequisites.REQ_MANAGED_FOLDER_ID) = If(Fol.IsManagedFolder, CObj(Fol.ManagedFolderID), DBNull.Value)
                    Values(FolderRequisites.REQ_USER_OBJECT_ACCESS_RIGHTS_CODE) = Fol.RightsCode()
                Case ObjectType.ReferenceRecord
                    Dim Rec = DirectCast(Obj, ReferenceRecord)
                    ' VID carries the ID of the reference the record belongs to, so rows of one
                    ' reference share it.
                    Values(MainSectionRequisites.REQ_VID) = Rec.ParentReference.ID
                    Values(ReferenceRequisites.REQ_NAME) = NullIfEmpty(Rec.Name)
                    Values(ReferenceRequisites.REQ_CREATED) = NullIfEmpty(Data.Value(ReferenceRequisites.REQ_CREATED))
                    Values(ReferenceRequisites.REQ_MODIFIED) = NullIfEmpty(Data.Value(ReferenceRequisites.REQ_MODIFIED))
                Case ObjectType.Task, ObjectType.Job
                    Dim Work = DirectCast(Obj, CustomWork)
                    Values(CustomWorkRequisites.REQ_ENCODE_TYPE) = CStr(If(Data.Value(CustomWorkRequisites.REQ_ENCODE_TYPE), "N"))
                    Values(CustomWorkRequisites.REQ_SESSION_KEY_PLUGIN_NAME) = Work.EncryptionPluginName
                    Values(CustomWorkRequisites.REQ_SESSION_KEY_PLUGIN_VERSION) = NullIfEmpty(Work.EncryptionPluginVersion)
                    Values(CustomWorkRequisites.REQ_SUBJECT) = Work.Subject
                    ' A Created of Date.MinValue is taken as unset and written as DBNull. The job
                    ' branch below writes Created as is.
                    Values(CustomWorkRequisites.REQ_START_DATE) = If(Work.Created = Date.MinValue, CObj(DBNull.Value), Work.Created)
                    Values(CustomWorkRequisites.REQ_MODIFIED) = Work.Modified
                    Values(CustomWorkRequisites.REQ_TASK_STATE) = CStr(If(Data.Value("State"), ""))
                    If Obj.Type = ObjectType.Task Then
                        Values(CustomWorkRequisites.REQ_HAS_INITIATOR_RIGHTS) = YesNo(DirectCast(Obj, Task).HasUserInitiatorRights)
                    Else
                        Dim Job = DirectCast(Obj, Job)
                        Values(CustomWorkRequisites.REQ_JOB_SUBJECT) = Job.Subject
                        Values(CustomWorkRequisites.Jobs.REQ_START_DATE) = Job.Created
                        Values(CustomWorkRequisites.Jobs.REQ_MODIFIED) = Job.Modified
                        ' The job's state and kind columns carry the "SBRSE_" prefix and are read
                        ' from the data's "State" and "Kind" values, "" when absent.
                        Values("SBRSE_" & CustomWorkRequisites.Jobs.REQ_JOB_STATE) = CStr(If(Data.Value("State"), ""))
                        Values("SBRSE_" & CustomWorkRequisites.Jobs.REQ_JOB_KIND) = CStr(If(Data.Value("Kind"), ""))
                        Values(CustomWorkRequisites.REQ_JOB_READED) = YesNo(Job.IsRead)
                        ' Initiator rights are derived by comparing the initiator's ID with the
                        ' owning context's current user. A job without an initiator gives "N".
                        Values(CustomWorkRequisites.REQ_HAS_INITIATOR_RIGHTS) = YesNo(Job.Initiator IsNot Nothing AndAlso Job.Initiator.ID = Obj.OwnerContext.CurrentUser.ID)
                        Values(CustomWorkRequisites.REQ_HAS_PERFORMER_RIGHTS) = YesNo(Job.HasUserPerformerRights)
                        Values(CustomWorkRequisites.REQ_JOB_HAS_ACTIVE_SUBTASKS) = YesNo(Job.HasActiveSubtasks)
                    End If
            End Select
            ' A Nothing Requisites is treated as empty. A requisite not already set is read raw
            ' from the data, DBNull when missing.
            For Each Name In If(Requisites, Enumerable.Empty(Of String)())
                If Not Values.ContainsKey(Name) Then Values(Name) = If(Data.Value(Name), DBNull.Value)
                Dim TextColumn = Utilities.GetDisplayTextRequisiteFieldName(Name)
                ' The display text is added only when no column of that name exists yet. A
                ' requisite that is null, or that throws RequisiteNotFoundException, leaves the
                ' text DBNull instead of failing the row.
                If Not Values.ContainsKey(TextColumn) Then
                    Dim Text As Object = DBNull.Value
                    Try
                        Dim Req = Obj.Requisites(Name)
                        If Not Req.IsNull Then Text = Req.DisplayValue
                    Catch ex As SBRSE.Exceptions.RequisiteNotFoundException
                    End Try
                    Values(TextColumn) = Text
                End If
            Next
            Dim Table As New DataTable()
            For Each Item In Values
                ' Each column's type is the runtime type of its value, or Object for DBNull and
                ' Nothing. Since a new table is made for every call, rows of different objects do
                ' not share a schema.
                Table.Columns.Add(Item.Key, If(IsDBNull(Item.Value) OrElse Item.Value Is Nothing, GetType(Object), Item.Value.GetType()))
            Next
            ' Columns and values come from the same dictionary, so they line up. Any Nothing
            ' becomes DBNull. Rows.Add returns the new row, which stays attached to its one-row
            ' table.
            Return Table.Rows.Add(Values.Values.Select(Function(V) If(V, DBNull.Value)).ToArray())
        End Function

    End Class

    ''' <summary>
    ''' The filter expressions of references and queries: [Requisite]="value" and
    ''' [Requisite]!="value" conditions joined with &amp; (and) and | (or), with parentheses.
    ''' Values are compared as text, ignoring case.
    ''' </summary>
    Friend Class FilterExpression
        ''' <summary>
        ''' FText is the whole expression and FPosition the parse cursor. A new parser is made for
        ''' every Matches call, so the cursor is never shared.
        ''' </summary>
        Private ReadOnly FText As String
        Private ReadOnly FValue As Func(Of String, String)
        Private FPosition As Integer

        Private Sub New(Text As String, Value As Func(Of String, String))
            FText = Text
            FValue = Value
        End Sub

        ''' <summary>
        ''' Requisite values are read as text from the object's data; a missing value compares as
        ''' "".
        ''' </summary>
        Friend Shared Function Matches(Expression As String, Obj As BaseDataObject) As Boolean
            Return Matches(Expression, Function(Name) CStr(If(Obj.FData.Value(Name), "")))
        End Function

        ''' <summary>
        ''' Recursive descent: ParseOr over ParseAnd over ParseTerm, so &amp; binds tighter than |.
        ''' An empty or blank expression matches everything. Text left over after a full parse
        ''' throws FormatException; for example, [A]="1" [B]="2" fails at the second [.
        ''' </summary>
        Friend Shared Function Matches(Expression As String, Value As Func(Of String, String)) As Boolean
            If String.IsNullOrWhiteSpace(Expression) Then Return True
            Dim Parser As New FilterExpression(Expression, Value)
            Dim Result = Parser.ParseOr()
            Parser.SkipSpaces()
            If Parser.FPosition < Parser.FText.Length Then Throw New FormatException("Unexpected text in the filter: " & Expression)
            Return Result
        End Function

        Private Sub SkipSpaces()
            While FPosition < FText.Length AndAlso Char.IsWhiteSpace(FText(FPosition))
                FPosition += 1
            End While
        End Sub

        Private Function Accept(Token As String) As Boolean
            SkipSpaces()
            ' The token must match case-sensitively at the cursor after spaces. The cursor moves
            ' past the token only on a match, so a failed Accept can be followed by trying another
            ' token.
            If String.CompareOrdinal(FText, FPosition, Token, 0, Token.Length) = 0 Then
                FPosition += Token.Length
                Return True
            End If
            Return False
        End Function

        Private Function ParseOr() As Boolean
            Dim Result = ParseAnd()
            While Accept("|")
                ' The right operand is parsed on every pass, so the cursor always moves past it
                ' whatever Result already is. Both sides are thus evaluated even when the left one
                ' is already true.
                Result = ParseAnd() Or Result
            End While
            Return Result
        End Function

        Private Function ParseAnd() As Boolean
            Dim Result = ParseTerm()
            While Accept("&")
                ' As with |, the right term is always parsed, which keeps the cursor past it even
                ' when Result is False.
                Result = ParseTerm() And Result
            End While
            Return Result
        End Function

        Private Function ParseTerm() As Boolean
            If Accept("(") Then
                Dim Inner = ParseOr()
                If Not Accept(")") Then Throw New FormatException("A ) is missing in the filter: " & FText)
                Return Inner
            End If
            ' Outside parentheses, a condition has the form [Name]="value" or [Name]!="value";
            ' anything else throws FormatException.
            If Not Accept("[") Then Throw New FormatException("A condition must start with [ in the filter: " & FText)
            ' The name runs to the first ] after the cursor, so a requisite name cannot contain ]
            ' and is taken without trimming.
            Dim NameEnd = FText.IndexOf("]"c, FPosition)
            If NameEnd < 0 Then Throw New FormatException("A ] is missing in the filter: " & FText)
            Dim Name = FText.Substring(FPosition, NameEnd - FPosition)
            FPosition = NameEnd + 1
            ' "!=" is tried before "=", so a negated condition is not misread as an = with a stray
            ' !.
            Dim Negate = Accept("!=")
            If Not Negate AndAlso Not Accept("=") Then Throw New FormatException("An = is missing in the filter: " & FText)
            If Not Accept("""") Then Throw New FormatException("A value must be quoted in the filter: " & FText)
            ' The value ends at the next double quote; there is no escape, so a value cannot
            ' contain a quote.
            Dim ValueEnd = FText.IndexOf(""""c, FPosition)
            If ValueEnd < 0 Then Throw New FormatException("A "" is missing in the filter: " & FText)
            Dim Expected = FText.Substring(FPosition, ValueEnd - FPosition)
            FPosition = ValueEnd + 1
            ' Both sides are trimmed and compared ignoring case. For example, [State]!=" done "
            ' against "Done" gives Equal True and Negate True, so Xor returns False.
            Dim Equal = String.Equals(FValue(Name).Trim(), Expected.Trim(), StringComparison.OrdinalIgnoreCase)
            Return Equal Xor Negate
        End Function
    End Class

End Namespace
