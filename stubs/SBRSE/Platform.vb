' Stand-in for parts of the maker's SBRSE platform library that the project calls: the exceptions,
' the converters of stored codes (the values of the rows the API layer hands to the models) to the
' numeric values of the API enums, the date period and the management utilities.
Namespace SBRSE.Exceptions

    ''' <summary>A requisite that the object does not have was asked for.</summary>
    Public Class RequisiteNotFoundException
        Inherits Exception
        Public Sub New(RequisiteName As String)
            MyBase.New("Requisite not found: " & RequisiteName)
        End Sub
    End Class

    ''' <summary>The server failed inside an operation.</summary>
    Public Class InternalException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

End Namespace

Namespace SBRSE.Data

    ''' <summary>The user's mark on an object: U unread, R read, anything else none.</summary>
    Public Class UserMarkConv
        Public Shared Function FromString(Code As Object) As Integer
            Select Case CodeText(Code)
                Case "U" : Return 1
                Case "R" : Return 2
                Case Else : Return 0
            End Select
        End Function

        Friend Shared Function CodeText(Code As Object) As String
            If Code Is Nothing OrElse IsDBNull(Code) Then Return ""
            Return CStr(Code).Trim().ToUpperInvariant()
        End Function
    End Class

    ''' <summary>Encryption: P password, C certificate, anything else none.</summary>
    Public Class EncodeTypeConv
        Public Shared Function FromString(Code As Object) As Integer
            Select Case UserMarkConv.CodeText(Code)
                Case "P" : Return 1
                Case "C" : Return 2
                Case Else : Return 0
            End Select
        End Function
    End Class

    ''' <summary>Rights code: each letter is a right, V view 1, E edit 2, M modify 4, D delete 8.</summary>
    Public Class DocumentRightModeConv
        Public Shared Function FromString(Code As Object) As Integer
            Dim Result As Integer = 0
            For Each C As Char In UserMarkConv.CodeText(Code)
                Select Case C
                    Case "V"c : Result = Result Or 1
                    Case "E"c : Result = Result Or 2
                    Case "M"c : Result = Result Or 4
                    Case "D"c : Result = Result Or 8
                End Select
            Next
            Return Result
        End Function
    End Class

    ''' <summary>Folder rights code, with the letters of documents.</summary>
    Public Class FolderRightModeConv
        Public Shared Function FromString(Code As Object) As Integer
            Return DocumentRightModeConv.FromString(Code)
        End Function
    End Class

    ''' <summary>Special folder type: I inbox 1, O outbox 2, C components 3, anything else an ordinary folder 0.</summary>
    Public Class FolderTypeConv
        Public Shared Function FromString(Code As Object) As Integer
            Select Case UserMarkConv.CodeText(Code)
                Case "I" : Return 1
                Case "O" : Return 2
                Case "C" : Return 3
                Case Else : Return 0
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Folder content kind: F folders 1, E documents 2, T tasks 3, J jobs 4, K components 6,
    ''' anything else (M mixed, C search card) all 0.
    ''' </summary>
    Public Class ContentKindConv
        Public Shared Function FromString(Code As Object) As Integer
            Select Case UserMarkConv.CodeText(Code)
                Case "F" : Return 1
                Case "E" : Return 2
                Case "T" : Return 3
                Case "J" : Return 4
                Case "K" : Return 6
                Case Else : Return 0
            End Select
        End Function
    End Class

    ''' <summary>Work state: R running 1, D done 2, A aborted 3, S continued 4, C controlled 5, anything else init 0.</summary>
    Public Class WorkStateConv
        Public Shared Function FromString(Code As Object) As Integer
            Select Case UserMarkConv.CodeText(Code)
                Case "R" : Return 1
                Case "D" : Return 2
                Case "A" : Return 3
                Case "S" : Return 4
                Case "C" : Return 5
                Case Else : Return 0
            End Select
        End Function
    End Class

    ''' <summary>Job kind: C cognitive 1, I information 2, N notification 3, anything else regular 0.</summary>
    Public Class JobKindConv
        Public Shared Function FromString(Code As Object) As Integer
            Select Case UserMarkConv.CodeText(Code)
                Case "C" : Return 1
                Case "I" : Return 2
                Case "N" : Return 3
                Case Else : Return 0
            End Select
        End Function
    End Class

End Namespace

Namespace SBRSE.DesignPatterns

    ''' <summary>A period of dates from Start to Finish, both included.</summary>
    <Serializable()>
    Public Class DatePeriod
        Public Property Start As Date
        Public Property Finish As Date

        Public Sub New(Start As Date, Finish As Date)
            Me.Start = Start
            Me.Finish = Finish
        End Sub
    End Class

End Namespace

Namespace SBRSE.Management

    Public Class Utilities
        ''' <summary>The column that holds the display text of a requisite beside its value.</summary>
        Public Shared Function GetDisplayTextRequisiteFieldName(RequisiteName As String) As String
            Return "SBRSE_" & RequisiteName & "_Text"
        End Function
    End Class

End Namespace
