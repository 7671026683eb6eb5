' Contract for controls set up from a named-parameter dictionary that also return an
' initialisation script.
Imports System.Web

Namespace Models
Public Interface IDynamicControl

  Sub InitAsDynamic(ByVal Params As Dictionary(Of String, Object))

  Function GetInitScript() As String
End Interface


End Namespace
