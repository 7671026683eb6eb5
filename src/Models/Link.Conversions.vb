' Converts between this serializable link model and API links, data objects and loosely typed
' dictionaries, using short kind strings such as EDOC or REF in place of the API object type. Each
' constructor chains to the parameterless constructor before setting ID, Kind and CompCode. ToLink
' and ToLinks turn models back into API links.
Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.Diagnostics
Imports TelreLor.WebAccess.Management

Namespace Models
    <Serializable()>
    Partial Public Class Link
        Implements IEquatable(Of Link)

        ''' <summary>
        ''' Comment, WorkPlan and other unlisted types raise ArgumentException, so those objects
        ''' cannot become links.
        ''' </summary>
        Private Shared Function ObjectType2String(ByVal Type As API.ObjectType) As String
            Select Case Type
                Case API.ObjectType.Document
                    Return "EDOC"
                Case API.ObjectType.Folder
                    Return "FOL"
                Case API.ObjectType.Task
                    Return "TASK"
                Case API.ObjectType.Job
                    Return "JOB"
                Case API.ObjectType.ReferenceRecord
                    Return "REF"
                Case API.ObjectType.Any
                    Return "ANY"
            End Select
            Throw New ArgumentException()
        End Function

        ''' <summary>
        ''' Unlike the forward mapping, an unrecognized string does not throw. It returns Result
        ''' unassigned, which is the enum's default value.
        ''' </summary>
        Private Shared Function String2ObjectType(ByVal Type As String) As API.ObjectType
            Dim Result As API.ObjectType
            Select Case Type
                Case "EDOC"
                    Return API.ObjectType.Document
                Case "FOL"
                    Return API.ObjectType.Folder
                Case "TASK"
                    Return API.ObjectType.Task
                Case "JOB"
                    Return API.ObjectType.Job
                Case "REF"
                    Return API.ObjectType.ReferenceRecord
                Case "ANY"
                    Return API.ObjectType.Any
            End Select
            Return Result
        End Function


        Public Sub New(ByVal aID As Integer, ByVal aKind As String, ByVal aCompCode As String)
            Me.New()
            Me.ID = aID
            Me.Kind = aKind
            Me.CompCode = aCompCode
            ' A CompCode beginning with "%" is treated as URL-encoded and decoded. Any other value
            ' is kept as given.
            If (Not CompCode Is Nothing) AndAlso (CompCode.StartsWith("%")) Then
                Me.CompCode = System.Web.HttpUtility.UrlDecode(CompCode)
            End If
        End Sub

        Public Sub New(ByVal Link As API.Link)
            Me.New()
            Me.ID = Link.ID
            Me.Kind = ObjectType2String(Link.Type)
            Me.CompCode = Utils.DecodeStr(Link.ReferenceName)
        End Sub

        ''' <summary>
        ''' Reads ID and a numeric type code from the dictionary. The code goes through
        ''' ObjectType2String, so missing keys, bad casts or unmapped types all land in the Catch.
        ''' There they are logged and rethrown as a plain Exception carrying the localized format
        ''' message and the original text.
        ''' </summary>
        Public Sub New(ByVal Link As System.Collections.Generic.Dictionary(Of String, Object))
            Me.New()
            Try
                Me.ID = Link("ID")
                Me.Kind = ObjectType2String(CInt(IIf(Link.ContainsKey("Kind"), Link("Kind"), Link("Type"))))
                If Link.ContainsKey("CompCode") Then Me.CompCode = Utils.DecodeStr(Link("CompCode"))
            Catch ex As Exception
                Log.LogException(ex)
                Throw New Exception(WebSession.L("ERR_LINK_FORMAT_ERROR") + Environment.NewLine + ex.Message)
            End Try
        End Sub

        Public Sub New(ByVal Obj As API.BaseDataObject)
            Me.New()
            Me.ID = Obj.ID
            Me.Kind = ObjectType2String(Obj.Type)
            ' CompCode is set only for reference records, from the parent reference's name. Other
            ' kinds leave it at its default.
            If Obj.Type = API.ObjectType.ReferenceRecord Then Me.CompCode = DirectCast(Obj, API.ReferenceRecord).ParentReference.Name
        End Sub

        Public Overloads Function Equals(ByVal other As Link) As Boolean Implements System.IEquatable(Of Link).Equals
            ' CompCode matters only when Kind is REF, with REF matched case-insensitively. The
            ' Kind comparison itself is case-sensitive.
            If (Me.ID <> other.ID) OrElse (Me.Kind <> other.Kind) OrElse (Me.Kind.ToUpper = "REF" AndAlso Me.CompCode <> other.CompCode) Then Return False
            Return True
        End Function

        ''' <summary>
        ''' The third argument is whatever Utils.TryGuessEncoding writes into encodingname for
        ''' CompCode, and stays empty if nothing is written.
        ''' </summary>
        Public Function ToLink() As API.Link
            Dim encodingname As String = ""
            Utils.TryGuessEncoding(CompCode, encodingname)
            Return New API.Link(ID, String2ObjectType(Kind), encodingname)
        End Function

        ''' <summary>
        ''' Converts eagerly into a new list, calling ToLink on each item in order.
        ''' </summary>
        Public Shared Function ToLinks(ByVal LinkModels As IEnumerable(Of Link)) As IEnumerable(Of API.Link)
            Dim Result As New List(Of API.Link)
            For Each Item In LinkModels
                Result.Add(Item.ToLink())
            Next
            Return Result
        End Function
    End Class
End Namespace
