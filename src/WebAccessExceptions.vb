' Defines the exceptions the web layer raises for empty required fields, an invalid user context
' or operation token, and failed login or a missing authentication provider. Each builds its
' message from a message code passed through L.
Imports System.Web

Public Class EmptyRequiredRequisiteException
    Inherits Exception

    Private FMessage As String

    ''' <summary>
    ''' The base constructor receives no message, so this override supplies the text built in the
    ''' constructors.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Return FMessage
        End Get
    End Property

    Public Sub New(RequisiteCaption As String)
        FMessage = L("REQUIRED_REQUISITE_EMPTY", RequisiteCaption)
    End Sub

    Public Sub New(EmptyRequisites As String, Tabs As String)
        ' A comma in Tabs, as in "Main, Extra", selects the multi-tab message. The tab text is
        ' HTML-encoded, while EmptyRequisites is inserted as given.
        If Tabs.Contains(",") Then
            FMessage = String.Format(L("REQUIRED_REQUISITE_EMPTY_ON_TABS_MULTI"),
                                 HttpUtility.HtmlEncode(Tabs), EmptyRequisites)
        Else
            FMessage = String.Format(L("REQUIRED_REQUISITE_EMPTY_ON_TABS"),
                                 HttpUtility.HtmlEncode(Tabs), EmptyRequisites)
        End If
    End Sub
End Class

Public Class InvalidContextException
    Inherits Exception
    Public Sub New()
        MyBase.New(L("ERR_INVALID_USER_CONTEXT", SessionHelper.SessionID))
    End Sub
End Class

Public Class InvalidTokenException
    Inherits Exception
    Public Sub New()
        MyBase.New(L("ERR_INVALID_OPERATION_TOKEN"))
    End Sub
End Class

Public Class LoginException
    Inherits Exception
    Public Sub New()
        MyBase.New(L("ERR_LOGIN_FAILED"))
    End Sub

    Public Sub New(MessageCode As String)
        MyBase.New(L(MessageCode))
    End Sub
End Class

Public Class InvalidIdentityClaimsSetException
    Inherits LoginException
    Public Sub New()
        ' The bare code is passed because the LoginException(MessageCode) constructor applies L
        ' itself.
        MyBase.New("ERR_INVALID_IDENTITY_CLAIMS_SET")
    End Sub
End Class

Public Class AuthenticationProviderNotFoundException
    Inherits Exception
    Public Sub New()
        MyBase.New(L("ERR_AUTH_PROVIDER_NOT_FOUND"))
    End Sub
End Class
