Imports TelreLor.WebAccess.API
Imports TelreLor.WebAccess.API.Exceptions
Imports TelreLor.WebAccess.WebSession

Public Class UserOperationToken
  Public OpCode As OperationCode
  Public OpParams() As Object
  Public Readonly UserHostAddress As String
  Public UserSessionID As String
  Public LastAccessTime As Date

  Public Sub New(HostAddress As String)
    UserHostAddress = If(HostAddress = "::1", "127.0.0.1", HostAddress)
  End Sub

  Public Function IsOperationValid(UserIP As String, Operation As OperationCode, ParamArray Parameters() As Object) As Boolean
    UserIP = If(UserIP = "::1", "127.0.0.1", UserIP)

    ' All bits of Operation must be in OpCode: OpCode 3 allows 2 but not 4. Parameters must
    ' match one by one, in order.
    If UserIP = UserHostAddress AndAlso (Operation And Me.OpCode) = Operation AndAlso Enumerable.SequenceEqual(Parameters, OpParams) Then
      Return True
    End If
    Return False
  End Function

  Public Enum OperationCode
    Undefined = 0
    DownloadDocumentBody = 1
    UploadDocumentBody = 2
    UpdateAgent = 4
    SignDocument = 8
    ''' <summary>
    ''' SignTask has the same value as SignDocument, so a token that allows one also allows the
    ''' other.
    ''' </summary>
    SignTask = 8
    GetNewJobList = 16
    LockVersion = 32
    UnlockVersion = 64
    GetEncryptionKey = 128
    ''' <summary>
    ''' Diagnostics uses the top bit, which stays apart from every other flag.
    ''' </summary>
    Diagnostics = &H80000000
  End Enum
End Class
