' Maps an e-mail configuration element onto typed properties. Each property reads and writes its
' XML attribute through the ConfigurationElement indexer, so values come from the loaded
' configuration file, and setters change only the in-memory element. The sender and receivers
' attributes must be present. displayName falls back to a fixed default when it is omitted, and
' replyToDomain may be absent.
Option Strict On

Imports System.Configuration

Namespace API
	Public Class EmailsSetting
		Inherits ConfigurationElement

#Region "Properties"
		<ConfigurationProperty("sender", IsRequired:=True)>
		Public Property Sender As String
			Get
				Return CStr(Me("sender"))
			End Get
			Set(value As String)
				Me("sender") = value
			End Set
		End Property

		<ConfigurationProperty("displayName", IsRequired:=False, DefaultValue:="BugReporter")>
		Public Property DisplayName As String
			Get
				Return CStr(Me("displayName"))
			End Get
			Set(value As String)
				Me("displayName") = value
			End Set
		End Property

		<ConfigurationProperty("receivers", IsRequired:=True)>
		Public Property Receivers As String
			Get
				Return CStr(Me("receivers"))
			End Get
			Set(value As String)
				Me("receivers") = value
			End Set
		End Property

		<ConfigurationProperty("replyToDomain", IsRequired:=False)>
		Public Property ReplyToDomain As String
			Get
				Return CStr(Me("replyToDomain"))
			End Get
			Set(value As String)
				Me("replyToDomain") = value
			End Set
		End Property

#End Region

	End Class

End Namespace
