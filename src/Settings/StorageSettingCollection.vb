' Collection of storage elements named "storage" in the configuration. Each is built as a
' StorageSetting and keyed by its Name, so two entries with the same name share one key.
Imports System.Configuration

Namespace Settings

	Public Class StorageSettingCollection
		Inherits ConfigurationElementCollection

#Region "Methods, protected..."

		Protected Overrides Function CreateNewElement() As ConfigurationElement
			Return New StorageSetting()
		End Function

		Protected Overrides Function GetElementKey(element As ConfigurationElement) As Object
			Return DirectCast(element, StorageSetting).Name
		End Function

#End Region

#Region "Properties, protected..."

		''' <summary>
		''' BasicMap means entries are plain storage elements, without add, remove or clear
		''' directives.
		''' </summary>
		Public Overrides ReadOnly Property CollectionType() As ConfigurationElementCollectionType
			Get
				Return ConfigurationElementCollectionType.BasicMap
			End Get
		End Property

		Protected Overrides ReadOnly Property ElementName() As String
			Get
				Return "storage"
			End Get
		End Property

#End Region

	End Class

End Namespace
