' Configuration element for client-side logging, with a level, a folder and an enabled flag. All
' three are optional, and logging is off unless enabled is set.
Imports System.Configuration

Namespace Settings

	Public Class ClientLogSetting
		Inherits ConfigurationElement

		<ConfigurationProperty("level", IsRequired:=False)>
		Public Property Level As String
			Get
				' A missing or empty level attribute reads as "error", so callers never get an
				' empty level. The stored attribute itself stays unchanged.
				Return If(String.IsNullOrEmpty(CStr(Me("level"))), "error", CStr(Me("level")))
			End Get
			Set(value As String)
				Me("level") = value
			End Set
		End Property

		<ConfigurationProperty("folder", IsRequired:=False)>
		Public Property FolderPath As String
			Get
				Return CStr(Me("folder"))
			End Get
			Set(value As String)
				Me("folder") = value
			End Set
		End Property

		<ConfigurationProperty("enabled", IsRequired:=False, DefaultValue:=False)>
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
