' Form data as keyed requisites plus details nested three dictionaries deep.
Namespace Models
Public Class SerializedForm
    Public requisites As Dictionary(Of String, Object)
    Public details As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, Object)))
End Class
End Namespace
