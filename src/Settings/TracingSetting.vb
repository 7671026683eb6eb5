' Configuration element for tracing: an optional enabled flag, off by default, and a required log
' folder, both held as attributes of the tracing element.
Imports System.Configuration

Namespace Settings

	Public Class TracingSetting
		Inherits ConfigurationElement

		<ConfigurationProperty("enabled", IsRequired:=False, DefaultValue:=False)>
		Public Property IsEnabled As Boolean
			Get
				Return CBool(Me("enabled"))
			End Get
			Set(value As Boolean)
				Me("enabled") = value
			End Set
		End Property

		<ConfigurationProperty("logFolder", IsRequired:=True)>
		Public Property LogFolderPath As String
			Get
				Return CStr(Me("logFolder"))
			End Get
			Set(value As String)
				Me("logFolder") = value
			End Set
		End Property

	End Class

End Namespace
