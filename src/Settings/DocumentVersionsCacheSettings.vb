' Document versions cache element with a fixed Name. Capacity and storage come from
' BaseCacheSetting.
Namespace Settings

	Public Class DocumentVersionsCacheSettings
		Inherits BaseCacheSetting

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "DocumentVersionsCache"
			End Get
		End Property

	End Class

End Namespace
