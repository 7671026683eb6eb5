' Work tree cache element with a fixed Name. Capacity and storage come from BaseCacheSetting.
Namespace Settings

	Public Class CustomWorkTreeCacheSetting
		Inherits BaseCacheSetting

		Public Overrides ReadOnly Property Name As String
			Get
				Return "WorkTreeCache"
			End Get
		End Property

	End Class
End Namespace
