' Presents the Log class through the ILogger interface, using one lazily created instance for code
' that expects that interface.
Imports System.Web
Imports TelreLor.Foundation
Imports Services = TelreLor.Foundation.Services

Public Class LogAdapter
  Implements Services.ILogger

  Private Shared FInstance As Services.ILogger

  Public Shared ReadOnly Property Instance As Services.ILogger
    Get
      If FInstance Is Nothing Then FInstance = New LogAdapter
      Return FInstance
    End Get
  End Property

  Private Sub New()

  End Sub

  Public Sub LogMessage(ByVal Message As String, ByVal SeverityLevel As Services.LogMessageSeverityLevel, Optional ByVal environments As IDictionary(Of String, String) = Nothing) Implements Services.ILogger.LogMessage
    ' Every severity lands at information level. The message is treated as a message code, and
    ' environments is passed on as its single format argument.
    TelreLor.WebAccess.Log.LogInfo(Message, environments)
  End Sub

  Public Sub LogException(ByVal Exception As Exception, ByVal SeverityLevel As Services.LogMessageSeverityLevel, Optional ByVal environments As IDictionary(Of String, String) = Nothing) Implements Services.ILogger.LogException
    ' Severity and environments are dropped here.
    TelreLor.WebAccess.Log.LogException(Exception)
  End Sub

  Public Sub LogActivity(ByVal Message As String, ByVal activityEvent As Services.LogActivityEvent, Optional ByVal environments As IDictionary(Of String, String) = Nothing) Implements Services.ILogger.LogActivity
    ' ничего не пишем, здесь нам не нужен Lustomize
  End Sub
End Class
