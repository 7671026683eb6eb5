' Routes settings-layer log messages to LogProxy. Each level method passes the message code and
' parameters to L, converts the result with CStr, and logs it under the source "Settings" with
' Nothing as the last argument. LogException passes the exception itself instead.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Management

Namespace Settings
    Public Class Log
        ''' <summary>
        ''' Every entry written by this class carries this source tag.
        ''' </summary>
        Private Const Source As String = "Settings"
        Public Shared Sub LogDebugMsg(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
            LogProxy.LogDebugMsg(Source, CStr(L(MessageCode, Params)), Nothing)
        End Sub

        Public Shared Sub LogWarning(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
            LogProxy.LogWarning(Source, CStr(L(MessageCode, Params)), Nothing)
        End Sub

        Public Shared Sub LogInfo(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
            LogProxy.LogInfo(Source, CStr(L(MessageCode, Params)), Nothing)
        End Sub

        Public Shared Sub LogError(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
            LogProxy.LogError(Source, CStr(L(MessageCode, Params)), Nothing)
        End Sub

        Public Shared Sub LogFatalError(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
            LogProxy.LogFatalError(Source, CStr(L(MessageCode, Params)), Nothing)
        End Sub

        Public Shared Sub LogException(ByVal Ex As Exception)
            LogProxy.LogException(Source, Ex, Nothing)
        End Sub
    End Class
End Namespace
