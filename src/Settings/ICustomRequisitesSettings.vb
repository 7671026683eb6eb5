' Lets a settings type expose its custom requisites settings as a read-only property.
Namespace Settings

  Public Interface ICustomRequisitesSettings

    ReadOnly Property CustomRequisites() As CustomRequisitesSettings

  End Interface

End Namespace
