' Configuration element describing one storage: its name, which keys it in
' StorageSettingCollection, its type, and an optional database path.
Imports System.Configuration

Namespace Settings

	Public Class StorageSetting
		Inherits ConfigurationElement

		<ConfigurationProperty("name", IsRequired:=True)>
		Public Property Name As String
			Get
				Return CStr(Me("name"))
			End Get
			Set(Value As String)
				Me("name") = Value
			End Set
		End Property

		<ConfigurationProperty("type", IsRequired:=True, DefaultValue:="Unknown")>
		Public Property Type As StorageType
			Get
				Dim parsedType As StorageType
				' The type attribute is kept as text and parsed on each read. Text that names no
				' StorageType member, such as "xyz", reads as Unknown, and parsing is
				' case-sensitive.
				If Not [Enum].TryParse(CStr(Me("type")), parsedType) Then
					Return StorageType.Unknown
				End If

				Return parsedType
			End Get
			Set(Value As StorageType)
				Me("type") = Value.ToString()
			End Set
		End Property

		<ConfigurationProperty("databasePath", IsRequired:=False)>
		Public Property DatabasePath As String
			Get
				Return CStr(Me("databasePath"))
			End Get
			Set(Value As String)
				Me("databasePath") = Value
			End Set
		End Property

	End Class
End Namespace
