Imports System.Configuration

Namespace Authentication

    ''' <summary>A way of signing users in; each provider is made with its settings.</summary>
    Public Interface IAuthenticationProvider
        ''' <summary>
        ''' The single member: the settings the provider was created with.
        ''' </summary>
        ReadOnly Property Settings As AuthenticationProviderSettings
    End Interface

    ''' <summary>Signs users in with the login and password the server holds.</summary>
    Public Class CustomAuthenticationProvider
        Implements IAuthenticationProvider

        Public Sub New(Settings As AuthenticationProviderSettings)
            Me.Settings = Settings
        End Sub

        Public ReadOnly Property Settings As AuthenticationProviderSettings Implements IAuthenticationProvider.Settings
    End Class

    ''' <summary>The telrelor.authentication section: the providers and the alternate one.</summary>
    Public Class AuthenticationSettings
        Inherits ConfigurationSection

        ''' <summary>
        ''' Without the attribute this reads as "".
        ''' </summary>
        <ConfigurationProperty("alternateProvider", DefaultValue:="")>
        Public ReadOnly Property AlternateProvider As String
            Get
                Return CStr(Me("alternateProvider"))
            End Get
        End Property

        <ConfigurationProperty("providers")>
        <ConfigurationCollection(GetType(AuthenticationProviderSettings))>
        Public ReadOnly Property Providers As AuthenticationProviderSettingsCollection
            Get
                Return DirectCast(Me("providers"), AuthenticationProviderSettingsCollection)
            End Get
        End Property
    End Class

    Public Class AuthenticationProviderSettingsCollection
        Inherits ConfigurationElementCollection

        Protected Overrides Function CreateNewElement() As ConfigurationElement
            Return New AuthenticationProviderSettings
        End Function

        Protected Overrides Function GetElementKey(Element As ConfigurationElement) As Object
            ' Entries are keyed by their required name attribute.
            Return DirectCast(Element, AuthenticationProviderSettings).Name
        End Function
    End Class

    ''' <summary>A provider: its name and the type that implements it.</summary>
    Public Class AuthenticationProviderSettings
        Inherits ConfigurationElement

        <ConfigurationProperty("name", IsRequired:=True, IsKey:=True)>
        Public ReadOnly Property Name As String
            Get
                Return CStr(Me("name"))
            End Get
        End Property

        ''' <summary>
        ''' When the attribute is absent this reads as "", and ProviderType then fails.
        ''' </summary>
        <ConfigurationProperty("type", DefaultValue:="")>
        Public ReadOnly Property Type As String
            Get
                Return CStr(Me("type"))
            End Get
        End Property

        Public ReadOnly Property ProviderType As System.Type
            Get
                ' Resolved on every read. With throwOnError True, a name that cannot be resolved
                ' throws instead of returning Nothing; the name needs assembly qualification
                ' unless the type lives in the calling assembly or mscorlib.
                Return System.Type.GetType(Type, True)
            End Get
        End Property
    End Class

End Namespace
