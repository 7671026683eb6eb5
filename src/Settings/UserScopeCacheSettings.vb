Imports System.Configuration

Namespace Settings
	''' <summary>
	''' Exposes the configuration attribute nestingLevel as a typed Integer property, read and
	''' written through the base element's string-keyed indexer.
	''' </summary>
	Public Class UserScopeCacheSettings
		Inherits ConfigurationElement

		''' <summary>
		''' Optional. An absent nestingLevel reads as 0.
		''' </summary>
		<ConfigurationProperty("nestingLevel", IsRequired:=False, DefaultValue:=0)>
		Public Property NestingLevel As Integer
			Get
				' The indexer returns Object, so CInt converts the stored value to Integer.
				Return CInt(Me("nestingLevel"))
			End Get
			Set(value As Integer)
				Me("nestingLevel") = value
			End Set
		End Property

	End Class

End Namespace
