' Configuration element for collecting client statistics: a required log folder and a required
' enabled flag, both read and written through the element's attribute indexer.
Imports System.Configuration

Namespace Settings

	Public Class ClientStatisticSetting
		Inherits ConfigurationElement

		<ConfigurationProperty("logFolder", IsRequired:=True)>
		Public Property LogFolderPath As String
			Get
				Return CStr(Me("logFolder"))
			End Get
			Set(value As String)
				Me("logFolder") = value
			End Set
		End Property

		<ConfigurationProperty("enabled", IsRequired:=True, DefaultValue:=False)>
		Public Property IsEnabled As Boolean
			Get
				Return CBool(Me("enabled"))
			End Get
			Set(value As Boolean)
				Me("enabled") = value
			End Set
		End Property

	End Class

End Namespace
