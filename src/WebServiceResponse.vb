''' <summary>
''' Builds the common reply of the web services: a success flag, an optional error text and an
''' optional warning. Derived types add a typed Result and, for authentication, a result kind and
''' context ID. Constructors are protected, so replies are made only through the shared Fail and OK
''' factories, which turn empty messages into Nothing. The derived factories shadow the base ones
''' and differ in whether messages go through Management.Utils.MaskingErrorStringFromISBuilder, and
''' with which flag.
''' </summary>
Public Class WebServiceResponse

    Public Success As Boolean
    Public [Error] As String
    Public Warning As String

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The error text is stored as given, with only an empty string becoming Nothing. The warning
    ''' goes through MaskingErrorStringFromISBuilder with False.
    ''' </summary>
    Public Shared Function Fail(ErrorMessage As String, Optional WarningMessage As String = Nothing) As WebServiceResponse
        Return New WebServiceResponse() With { _
            .Success = False, _
            .Error = If(String.IsNullOrEmpty(ErrorMessage), Nothing, ErrorMessage), _
            .Warning = If(String.IsNullOrEmpty(WarningMessage), Nothing, Management.Utils.MaskingErrorStringFromISBuilder(WarningMessage, False))
        }
    End Function

    Public Shared Function OK(Optional WarningMessage As String = Nothing) As WebServiceResponse
        Return New WebServiceResponse() With {
            .Success = True,
            .Warning = If(String.IsNullOrEmpty(WarningMessage), Nothing, Management.Utils.MaskingErrorStringFromISBuilder(WarningMessage, False))
        }
    End Function

End Class

Public Class WebServiceResponse(Of T)
    Inherits WebServiceResponse

    Public Result As T

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Both messages go through MaskingErrorStringFromISBuilder with True, and a Result can still
    ''' be supplied with the failure.
    ''' </summary>
    Public Shared Shadows Function Fail(ErrorMessage As String, Optional WarningMessage As String = Nothing, Optional Result As T = Nothing) As WebServiceResponse(Of T)
        Return New WebServiceResponse(Of T)() With { _
            .Success = False, _
            .Result = Result, _
            .Error = If(String.IsNullOrEmpty(ErrorMessage), Nothing, Management.Utils.MaskingErrorStringFromISBuilder(ErrorMessage, True)), _
            .Warning = If(String.IsNullOrEmpty(WarningMessage), Nothing, Management.Utils.MaskingErrorStringFromISBuilder(WarningMessage, True))
        }
    End Function

    ''' <summary>
    ''' The warning is stored as given, without MaskingErrorStringFromISBuilder.
    ''' </summary>
    Public Shared Shadows Function OK(Result As T, Optional WarningMessage As String = Nothing) As WebServiceResponse(Of T)
        Return New WebServiceResponse(Of T)() With { _
            .Success = True, _
            .Result = Result, _
            .Warning = If(String.IsNullOrEmpty(WarningMessage), Nothing, WarningMessage)
        }
    End Function
End Class

Public Class AuthenticationServiceResponse
    Inherits WebServiceResponse(Of Integer)

    Public ResType As String
    Public ContexID As String

    Public Enum RequestResult
        Done
        ChangeDefaultPassword
        ShowLogonMessage
    End Enum

    ''' <summary>
    ''' Result holds the enum's integer value, with Done being 0. ContexID is the current WebSession
    ''' context ID only for Done, and empty otherwise.
    ''' </summary>
    Public Shared Shadows Function OK(Optional Result As RequestResult = RequestResult.Done, Optional WarningMessage As String = Nothing) As WebServiceResponse(Of Integer)
        Return New AuthenticationServiceResponse() With { _
            .Success = True, _
            .Result = Result, _
            .Warning = If(String.IsNullOrEmpty(WarningMessage), Nothing, Management.Utils.MaskingErrorStringFromISBuilder(WarningMessage, False)), _
            .ContexID = If(Result = RequestResult.Done, WebSession.Context.ID.ToString(), "")
        }
    End Function
End Class
