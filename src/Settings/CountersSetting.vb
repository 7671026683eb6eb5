' Configuration element for performance counter sampling. It holds an enabled flag, a required log
' folder and a default collection of sampler elements, each naming a counter category and a
' sampling interval in minutes. The nested collection type builds a CountersSamplingSetting for
' every sampler element and keys it by category.
Imports System.Configuration

Namespace Settings

	Public Class CountersSetting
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

		''' <summary>
		''' The empty property name marks this as the default collection, so sampler elements are
		''' written directly inside the counters element.
		''' </summary>
		<ConfigurationProperty("", IsDefaultCollection:=True)>
		Public ReadOnly Property Samplers As CountersSamplingSettingCollection
			Get
				Return DirectCast(Me(""), CountersSamplingSettingCollection)
			End Get
		End Property


		Public Class CountersSamplingSetting
			Inherits ConfigurationSection

			Public Sub New()

			End Sub

			<ConfigurationProperty("category", IsRequired:=True)>
			Public Property Category As String
				Get
					Return CStr(Me("category"))
				End Get
				Set(value As String)
					Me("category") = value
				End Set
			End Property

			''' <summary>
			''' The sampleIntervalMins attribute holds the interval in minutes and must be an
			''' Integer.
			''' </summary>
			<ConfigurationProperty("sampleIntervalMins", IsRequired:=True)>
			Public Property SampleInterval As Integer
				Get
					Return CInt(Me("sampleIntervalMins"))
				End Get
				Set(value As Integer)
					Me("sampleIntervalMins") = value
				End Set
			End Property

		End Class


		Public Class CountersSamplingSettingCollection
			Inherits ConfigurationElementCollection

			Protected Overrides Function CreateNewElement() As ConfigurationElement
				Return New CountersSamplingSetting()
			End Function

			''' <summary>
			''' Category is the key, so each sampler is identified by its category.
			''' </summary>
			Protected Overrides Function GetElementKey(element As ConfigurationElement) As Object
				Return DirectCast(element, CountersSamplingSetting).Category
			End Function

			Public Overrides ReadOnly Property CollectionType() As ConfigurationElementCollectionType
				Get
					' BasicMap means plain sampler elements, without add, remove or clear
					' directives.
					Return ConfigurationElementCollectionType.BasicMap
				End Get
			End Property

			Protected Overrides ReadOnly Property ElementName() As String
				Get
					Return "sampler"
				End Get
			End Property

		End Class


	End Class

End Namespace
