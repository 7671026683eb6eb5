' Wraps one logger named "Server" in shared methods that take a message code and format arguments,
' localize it through WebSession.L, and attach context values to each entry. The shared
' constructor runs before any member is used, so the assembly label and the logger exist before
' the first call. Activity methods map to start, stop, resume, suspend and transfer events, and
' message methods map to severity levels.
Imports FSystem = System
Imports FServices = TelreLor.Foundation.Services

Public Class Log
	Private Shared FAssembly As String
	Private Shared FLogger As API.Logger

	Public Shared ReadOnly Property Logger As FServices.ILogger
		Get
			Return FLogger
		End Get
	End Property

	Shared Sub New()
		Dim assembly As FSystem.Reflection.Assembly = FSystem.Reflection.Assembly.GetExecutingAssembly
		Dim name As FSystem.Reflection.AssemblyName = assembly.GetName
		' The label reads "Name, FileVersion", with the version read from the file at the
		' assembly's location.
		FAssembly = String.Format("{0}, {1}", name.Name, FSystem.Diagnostics.FileVersionInfo.GetVersionInfo(assembly.Location).FileVersion)
		FLogger = New API.Logger("Server")
	End Sub

	''' <summary>
	''' Each entry carries Assembly, User only once WebServer is initialized, and RequestURL and
	''' UserAgent. The last two are empty when no request is reachable. Reading Request can throw
	''' outside a request stage such as application start, hence the Try.
	''' </summary>
	Private Shared Function GetEnvironments() As FSystem.Collections.Generic.IDictionary(Of String, String)
		Dim Result = New FSystem.Collections.Generic.Dictionary(Of String, String)(3)
		Result.Add("Assembly", FAssembly)
		If WebServer.IsInitialized Then
			Result.Item("User") = WebSession.CurrentUserName
		End If
		Try
			If FSystem.Web.HttpContext.Current IsNot Nothing AndAlso
          FSystem.Web.HttpContext.Current.Request IsNot Nothing Then
				Result.Item("RequestURL") = FSystem.Web.HttpContext.Current.Request.RawUrl
				Result.Item("UserAgent") = FSystem.Web.HttpContext.Current.Request.UserAgent
			Else
				Result.Add("RequestURL", String.Empty)
				Result.Add("UserAgent", String.Empty)
			End If
		Catch ex As FSystem.Exception
			Result.Add("RequestURL", String.Empty)
			Result.Add("UserAgent", String.Empty)
		End Try

		Return Result
	End Function

	Public Shared Sub LogActivityStart(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
		FLogger.LogActivity(WebSession.L(MessageCode, Params), FServices.LogActivityEvent.Start, GetEnvironments())
	End Sub

	Public Shared Sub LogActivityStop(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
		FLogger.LogActivity(WebSession.L(MessageCode, Params), FServices.LogActivityEvent.[Stop], GetEnvironments())
	End Sub

	Public Shared Sub LogActivityResume(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
		FLogger.LogActivity(WebSession.L(MessageCode, Params), FServices.LogActivityEvent.Resume, GetEnvironments())
	End Sub

	Public Shared Sub LogActivitySuspend(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
		FLogger.LogActivity(WebSession.L(MessageCode, Params), FServices.LogActivityEvent.Suspend, GetEnvironments())
	End Sub

	Public Shared Sub LogActivityTransfer(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
		FLogger.LogActivity(WebSession.L(MessageCode, Params), FServices.LogActivityEvent.Transfer, GetEnvironments())
	End Sub

	''' <summary>
	''' Conditional("DEBUG") removes calls to this method, including evaluation of their arguments,
	''' from callers compiled without the DEBUG symbol.
	''' </summary>
	<FSystem.Diagnostics.Conditional("DEBUG")>
	Public Shared Sub LogDebugMsg(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
		FLogger.LogMessage(WebSession.L(MessageCode, Params), FServices.LogMessageSeverityLevel.Debug, GetEnvironments())
	End Sub

	Public Shared Sub LogWarning(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
		FLogger.LogMessage(WebSession.L(MessageCode, Params), FServices.LogMessageSeverityLevel.Warning, GetEnvironments())
	End Sub

	Public Shared Sub LogInfo(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
		FLogger.LogMessage(WebSession.L(MessageCode, Params), FServices.LogMessageSeverityLevel.Information, GetEnvironments())
	End Sub

	Public Shared Sub LogError(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
		FLogger.LogMessage(WebSession.L(MessageCode, Params), FServices.LogMessageSeverityLevel.[Error], GetEnvironments())
	End Sub

	Public Shared Sub LogFatalError(ByVal MessageCode As String, ByVal ParamArray Params() As Object)
		FLogger.LogMessage(WebSession.L(MessageCode, Params), FServices.LogMessageSeverityLevel.FatalError, GetEnvironments())
	End Sub

	''' <summary>
	''' Exceptions are always logged at Error severity.
	''' </summary>
	Public Shared Sub LogException(ByVal Ex As System.Exception)
		FLogger.LogException(Ex, FServices.LogMessageSeverityLevel.[Error], GetEnvironments())
	End Sub

End Class
