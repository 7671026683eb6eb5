' Shared base for cache configuration elements. Capacity and StorageName are read from the
' attributes of whichever cache element a subclass maps, while each subclass supplies its own
' fixed Name.
Imports System.Configuration

Namespace Settings

	Public MustInherit Class BaseCacheSetting
		Inherits ConfigurationElement

		Public MustOverride ReadOnly Property Name As String

		<ConfigurationProperty("capacity", IsRequired:=True, DefaultValue:=0)>
		Public Property Capacity As Integer
			Get
				Return CInt(Me("capacity"))
			End Get
			Set(value As Integer)
				Me("capacity") = value
			End Set
		End Property

		<ConfigurationProperty("storageName", IsRequired:=True, DefaultValue:="")>
		Public Property StorageName As String
			Get
				Return CStr(Me("storageName"))
			End Get
			Set(value As String)
				Me("storageName") = value
			End Set
		End Property

	End Class

End Namespace
