' Gives typed access to a bug-reporting configuration section: a screenshot folder, an enabled
' flag, nested SMTP settings and an emails element. Each property reads and writes the base
' class's value table under its configuration attribute name. SmtpSetting is the element that the
' smtpSettings property maps to.
Namespace API

  Public Class BugReportingSettings
    Inherits Configuration.ConfigurationSection

    ''' <summary>
    ''' Each Item key has to equal the name in its ConfigurationProperty attribute, because the
    ''' configuration system stores the parsed value under that name.
    ''' </summary>
    <Configuration.ConfigurationProperty("screenshotFolder", IsRequired:=True)> _
    Public Property ScreenshotFolder As String
      Get
        Return Item("screenshotFolder")
      End Get
      Set
        Item("screenshotFolder") = Value
      End Set
    End Property

    <Configuration.ConfigurationProperty("enabled", IsRequired:=True, DefaultValue:=False)> _
    Public Property Enabled As Boolean
      Get
        Return Item("enabled")
      End Get
      Set
        Item("enabled") = Value
      End Set
    End Property

    <Configuration.ConfigurationProperty("smtpSettings")> _
    Public Property SmtpSettings As SmtpSetting
      Get
        Return Item("smtpSettings")
      End Get
      Set
        Item("smtpSettings") = Value
      End Set
    End Property

    <Configuration.ConfigurationProperty("emails")> _
    Public Property Emails As EmailsSetting
      Get
        Return Item("emails")
      End Get
      Set
        Item("emails") = Value
      End Set
    End Property

  End Class

  ''' <summary>
  ''' Nested element holding the SMTP server address, port, user name and password. All four are
  ''' required and all are kept as strings, so the port is not checked as a number here.
  ''' </summary>
  Public Class SmtpSetting
    Inherits Configuration.ConfigurationElement

    <Configuration.ConfigurationProperty("address", IsRequired:=True)> _
    Public Property Address As String
      Get
        Return Item("address")
      End Get
      Set
        Item("address") = Value
      End Set
    End Property

    <Configuration.ConfigurationProperty("port", IsRequired:=True)> _
    Public Property Port As String
      Get
        Return Item("port")
      End Get
      Set
        Item("port") = Value
      End Set
    End Property

    <Configuration.ConfigurationProperty("userName", IsRequired:=True)> _
    Public Property UserName As String
      Get
        Return Item("userName")
      End Get
      Set
        Item("userName") = Value
      End Set
    End Property

    <Configuration.ConfigurationProperty("password", IsRequired:=True)> _
    Public Property Password As String
      Get
        Return Item("password")
      End Get
      Set
        Item("password") = Value
      End Set
    End Property

  End Class

End Namespace
