' Configuration section that collects diagnostics options as five child elements: counters,
' tracing, client statistics, client logs and server logs. Each property casts the element the
' framework built for its name to the matching settings type, whose own defaults apply when an
' attribute is omitted. None of the five children is marked required.
Imports System.Configuration

Namespace Settings

	Public Class DiagnosticsSettings
		Inherits ConfigurationSection

		<ConfigurationProperty("counters")>
		Public Property Counters As CountersSetting
			Get
				Return DirectCast(Me("counters"), CountersSetting)
			End Get
			Set(value As CountersSetting)
				Me("counters") = value
			End Set
		End Property

		<ConfigurationProperty("tracing")>
		Public Property Tracing As TracingSetting
			Get
				Return DirectCast(Me("tracing"), TracingSetting)
			End Get
			Set(value As TracingSetting)
				Me("tracing") = value
			End Set
		End Property

		<ConfigurationProperty("clientStatistic")>
		Public Property ClientStatistic As ClientStatisticSetting
			Get
				Return DirectCast(Me("clientStatistic"), ClientStatisticSetting)
			End Get
			Set(value As ClientStatisticSetting)
				Me("clientStatistic") = value
			End Set
		End Property

		<ConfigurationProperty("clientLog")>
		Public Property ClientLogs As ClientLogSetting
			Get
				Return DirectCast(Me("clientLog"), ClientLogSetting)
			End Get
			Set(value As ClientLogSetting)
				Me("clientLog") = value
			End Set
		End Property

		''' <summary>
		''' Server logging, unlike client logging, defaults to enabled and requires a folder.
		''' </summary>
		<ConfigurationProperty("serverLog")>
		Public Property ServerLogs As ServerLogSetting
			Get
				Return DirectCast(Me("serverLog"), ServerLogSetting)
			End Get
			Set(value As ServerLogSetting)
				Me("serverLog") = value
			End Set
		End Property

	End Class

End Namespace
