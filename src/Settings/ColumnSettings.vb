' Loads per-content-type column definitions from an XML file and exposes them as shared hash
' tables keyed by column name. Init must run first. It parses the Folders, EDocuments, Tasks,
' Jobs, References and UniversalFolder sections through GetColumns, which deserializes every
' Column node into a ColumnDescribe, and then adds one shared "empty" column to every table. Until
' Init runs, every table property returns Nothing. GetColumnSettingsByContentType picks the table
' for a folder content type, and GetSortedColumnNames orders that table's sortable columns by sort
' priority.
Imports TelreLor.WebAccess.API

Namespace Settings
	Public Class ColumnSettings

		''' <summary>
		''' Shared state filled only by Init. Each Init call assigns a new table to each of these
		''' fields.
		''' </summary>
		Private Shared FEDocumentColumns As Hashtable
		Private Shared FFolderColumns As Hashtable
		Private Shared FJobColumns As Hashtable
		Private Shared FTaskColumns As Hashtable
		Private Shared FReferenceColumns As Hashtable
		Private Shared FUniversalFolderColumns As Hashtable

		Public Shared ReadOnly Property EDocumentColumns As Hashtable
			Get
				Return FEDocumentColumns
			End Get
		End Property

		Public Shared ReadOnly Property FolderColumns As Hashtable
			Get
				Return FFolderColumns
			End Get
		End Property

		Public Shared ReadOnly Property JobColumns As Hashtable
			Get
				Return FJobColumns
			End Get
		End Property

		Public Shared ReadOnly Property TaskColumns As Hashtable
			Get
				Return FTaskColumns
			End Get
		End Property

		Public Shared ReadOnly Property ReferenceColumns As Hashtable
			Get
				Return FReferenceColumns
			End Get
		End Property

		Public Shared ReadOnly Property UniversalFolderColumns As Hashtable
			Get
				Return FUniversalFolderColumns
			End Get
		End Property

		Public Shared Function GetColumnSettingsByContentType(ByVal ContentType As API.Folder.FolderContentType) As Hashtable
			Dim ColumnSettings As Object = Nothing
			' ReferenceColumns cannot be reached through this method. Any content type not listed
			' leaves the result Nothing, which GetSortedColumnNames treats as having no columns.
			Select Case ContentType
				Case Folder.FolderContentType.Folders
					ColumnSettings = FolderColumns
				Case Folder.FolderContentType.EDocuments
					ColumnSettings = EDocumentColumns
				Case Folder.FolderContentType.Jobs
					ColumnSettings = JobColumns
				Case Folder.FolderContentType.Tasks
					ColumnSettings = TaskColumns
				Case Folder.FolderContentType.UniversalFolder
					ColumnSettings = UniversalFolderColumns
			End Select

			Return DirectCast(ColumnSettings, Hashtable)
		End Function

		''' <summary>
		''' Builds priority-to-name pairs for the sortable columns, and SortedDictionary keeps them
		''' ordered by priority whatever order the hash table enumerates in. Example: Date with
		''' SortPriority "1" and Title with "2" give 1→Date, 2→Title.
		''' </summary>
		Public Shared Function GetSortedColumnNames(ByVal ContentType As Folder.FolderContentType) As SortedDictionary(Of Integer, String)
			Dim ColumnSettings As Hashtable = GetColumnSettingsByContentType(ContentType)
			'строки отсортированы по сортирующему приоритету, т.к. в массиве-экземпляре столбец на i-ом месте должен иметь i-ый приоритет
			Dim SortedColumnNames As New SortedDictionary(Of Integer, String)
			If ColumnSettings IsNot Nothing Then
				Dim cd As ColumnDescribe
				Dim cdWrapper As Object
				Dim en As IDictionaryEnumerator = ColumnSettings.GetEnumerator()

				While en.MoveNext()
					cdWrapper = en.Current
					' Each entry is a DictionaryEntry read late-bound through Object, and its
					' Value is the ColumnDescribe that Init stored.
					cd = DirectCast(cdWrapper.Value, ColumnDescribe)

					If cd.IsSorted Then
						' A column is included only if it has both a SortHeader and a
						' SortPriority. SortPriority must convert to an Integer, and two columns
						' with the same priority make Add throw an ArgumentException.
						If cd.SortPriority IsNot Nothing Then SortedColumnNames.Add(CInt(cd.SortPriority), cd.Name)
					End If
				End While
			End If
			Return SortedColumnNames
		End Function

		'устанавливаем признак необхимости подключения ячейки с уникальными параметрами для открытия в новом окне
		'в декларациях столбцов с отмеченным изменяемым параметрам (ParamName) через "?", в обработчике JavaScript - без изменеий
		'при загрузке настроек добавляем "?", если он не был предусмотрен
		Private Shared Function GetColumns(nodes As System.Xml.XmlNodeList) As Hashtable
			Dim result As New Hashtable()
			Dim c As ColumnDescribe
			' One serializer serves all nodes. It maps a Column element's attributes onto
			' ColumnDescribe fields through the type's XmlRoot and XmlAttribute markings.
			Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(ColumnDescribe))
			' Returns an empty table when no nodes match.
			If (nodes IsNot Nothing) AndAlso (nodes.Count > 0) Then
				For Each node As System.Xml.XmlNode In nodes
					' Each node is deserialized from its own outer XML, so any attribute missing
					' from the node leaves that field at its ColumnDescribe initializer.
					c = DirectCast(xs.Deserialize(New IO.StringReader(node.OuterXml)), ColumnDescribe)

					' Example: Hyperlink "card.aspx" becomes "card.aspx?", while "card.aspx?id="
					' is left as it is. A missing or empty Hyperlink is not touched.
					If (Not String.IsNullOrEmpty(c.Hyperlink)) AndAlso (Not c.Hyperlink.Contains("?")) Then c.Hyperlink = c.Hyperlink & "?"
					' Entries are keyed by Name, so a later Column with the same Name replaces an
					' earlier one. A Column without a Name fails here, because Hashtable rejects a
					' Nothing key.
					result(c.Name) = c
				Next
			End If
			Return result
		End Function

		''' <summary>
		''' Reads the column file and rebuilds every table. The file must exist and be well-formed
		''' XML, or Load throws before any table is changed.
		''' </summary>
		Public Shared Sub Init(FileName As String)
			Dim doc As New System.Xml.XmlDocument()
			' With no resolver set, loading does not fetch external DTDs or entities that the file
			' references.
			doc.XmlResolver = Nothing
			doc.Load(FileName)

			' Folder columns are handled separately because one Column may declare several names.
			Dim Columns As Hashtable = GetColumns(doc.SelectNodes("//Folders/Column"))
			If Columns IsNot Nothing Then
				Dim cd As ColumnDescribe
				FFolderColumns = New Hashtable

				For Each Column As DictionaryEntry In Columns
					' A Name such as "Created;Modified" expands into two entries. Each is a
					' separate clone whose Name is set to its own part, so a later change to one
					' does not affect the other.
					If CStr(Column.Key).Contains(";") Then
						For Each ColName As String In CStr(Column.Key).Split(";")
							cd = DirectCast(Column.Value, ColumnDescribe).Clone()
							cd.Name = ColName
							FFolderColumns.Item(ColName) = cd
						Next
					Else
						' A name without ";" reuses the deserialized object as it is.
						FFolderColumns.Item(Column.Key) = Column.Value
					End If
				Next
				Columns = Nothing

			End If

			' A section with no Column gives an empty table, to which the empty column is added below.
			FEDocumentColumns = GetColumns(doc.SelectNodes("//EDocuments/Column"))
			FTaskColumns = GetColumns(doc.SelectNodes("//Tasks/Column"))
			FJobColumns = GetColumns(doc.SelectNodes("//Jobs/Column"))
			FReferenceColumns = GetColumns(doc.SelectNodes("//References/Column"))
			FUniversalFolderColumns = GetColumns(doc.SelectNodes("//UniversalFolder/Column"))

			' One ColumnDescribe instance is shared by all six tables, so a change made through
			' one table shows in all of them. It is added last, so it replaces any column named
			' "empty" from the file.
			Dim cdempty As ColumnDescribe = New ColumnDescribe("empty", "")
			cdempty.Visible = True
			FFolderColumns("empty") = cdempty
			FEDocumentColumns("empty") = cdempty
			FTaskColumns("empty") = cdempty
			FJobColumns("empty") = cdempty
			FReferenceColumns("empty") = cdempty
			FUniversalFolderColumns("empty") = cdempty

			doc = Nothing

		End Sub
	End Class

	''' <summary>
	''' Column definition deserialized from a Column element. Each public field maps to an attribute
	''' of the same name.
	''' </summary>
	<Serializable(), System.Xml.Serialization.XmlRoot("Column")> Public Class ColumnDescribe
		<System.Xml.Serialization.XmlAttribute()> Public Title As String
		<System.Xml.Serialization.XmlAttribute()> Public Name As String
		<System.Xml.Serialization.XmlAttribute()> Public Image As String
		<System.Xml.Serialization.XmlAttribute()> Public Requisite As String
		<System.Xml.Serialization.XmlAttribute()> Public JSAction As String
		<System.Xml.Serialization.XmlAttribute()> Public Hyperlink As String
		<System.Xml.Serialization.XmlAttribute()> Public CssClass As String
		''' <summary>
		''' Visible, SortAscendingByDefault and InNewWindow start as True, so a Column that omits
		''' these attributes keeps them True.
		''' </summary>
		<System.Xml.Serialization.XmlAttribute()> Public Visible As Boolean = True
		<System.Xml.Serialization.XmlAttribute()> Public ParamName As String
		<System.Xml.Serialization.XmlAttribute()> Public Head As String
		<System.Xml.Serialization.XmlAttribute()> Public SortHeader As String
		<System.Xml.Serialization.XmlAttribute()> Public SortPriority As String
		<System.Xml.Serialization.XmlAttribute()> Public SortAscendingByDefault As Boolean = True
		<System.Xml.Serialization.XmlAttribute()> Public InNewWindow As Boolean = True
		<System.Xml.Serialization.XmlAttribute()> Public [Property] As String = ""

		''' <summary>
		''' Parameterless constructor, required by XmlSerializer.
		''' </summary>
		Public Sub New()
		End Sub

		Public Sub New(ColumnName As String, Requisite As String, Optional JSAction As String = "", Optional HyperLink As String = "", Optional img As String = "")
			Name = ColumnName
			Me.Requisite = Requisite
			Me.JSAction = JSAction
			Me.Hyperlink = HyperLink
			Me.Image = img
		End Sub

		''' <summary>
		''' Copies each field one by one. A field added to the class must also be added here, or the
		''' clones Init makes for multi-name folder columns will lose it.
		''' </summary>
		Public Function Clone() As ColumnDescribe
			Dim NewColumn As New ColumnDescribe
			With NewColumn
				.CssClass = CssClass
				.Hyperlink = Hyperlink
				.Image = Image
				.JSAction = JSAction
				.Name = Name
				.ParamName = ParamName
				.Requisite = Requisite
				.Title = Title
				.Visible = Visible
				.Head = Head
				.InNewWindow = InNewWindow
				.SortHeader = SortHeader
				.SortPriority = SortPriority
				.SortAscendingByDefault = SortAscendingByDefault
				.[Property] = Me.[Property]
			End With
			Return NewColumn
		End Function

		''' <summary>
		''' Returns True whenever a SortHeader attribute is present, even if it is empty.
		''' </summary>
		Public Function IsSorted() As Boolean
			Return SortHeader IsNot Nothing
		End Function

	End Class
End Namespace
