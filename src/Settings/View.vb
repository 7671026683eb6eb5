' Loads a map from file extension to image name out of an XML file and builds sprite paths from
' it. init reads every document element, deserializes it into an EDocumentExtension and stores its
' img under its ext. ImgByExtension then turns a requested extension and size into a path.
Namespace Settings
	<Serializable(), System.Xml.Serialization.XmlRoot("document")> Public Class EDocumentExtension
		<System.Xml.Serialization.XmlAttribute("img")> Public Img As String
		<System.Xml.Serialization.XmlAttribute("ext")> Public Ext As String
	End Class

	Public Class View
		' Все содержimое файла
		Protected Shared FImgByExtension As Dictionary(Of String, String)

		' Процесс обновления
		Public Shared Sub init(FileName As String)
			Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
			Dim Docs As System.Xml.XmlNodeList
			Dim de As EDocumentExtension
			Dim xs As System.Xml.Serialization.XmlSerializer
			xs = New System.Xml.Serialization.XmlSerializer(GetType(EDocumentExtension))
			doc.XmlResolver = Nothing
			doc.Load(FileName)
			Docs = doc.SelectNodes("//document")

			If (Docs IsNot Nothing) AndAlso (Docs.Count > 0) Then
				FImgByExtension = New Dictionary(Of String, String)

				For Each node As System.Xml.XmlNode In Docs
					de = xs.Deserialize(New IO.StringReader(node.OuterXml))
					' A repeated ext keeps the last img, and keys are stored exactly as written in
					' the file.
					FImgByExtension(de.Ext) = de.Img
				Next
			End If
			doc = Nothing
		End Sub
		'получение концовки для имени файла изображения по расширению файла и размеру
		Public Shared ReadOnly Property ImgByExtension(Extension As String, Optional Size As Integer = 32) As String
			Get
				Dim Result As String
				' The argument is lowercased, so only keys written in lowercase can match.
				' Otherwise the entry with an empty ext is used, and that entry must exist. init
				' must already have loaded at least one document element.
				If FImgByExtension.ContainsKey(Extension.ToLower()) Then
					Result = FImgByExtension(Extension.ToLower)
				Else
					Result = FImgByExtension("")
				End If
				Dim Res() As String = Result.Split(".")
				' Example: img "pdf.png" at the default size gives "/App_Sprites/Doc/pdf_32.png".
				' The image name must contain a dot.
				Return String.Format("/App_Sprites/Doc/{0}_{1}.{2}", Res(0), Size, Res(1))
			End Get
		End Property

	End Class
End Namespace
