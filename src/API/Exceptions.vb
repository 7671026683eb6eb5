Namespace API.Exceptions

    ''' <summary>The session has no signed-in user's context.</summary>
    Public Class ContextNotFoundException
        Inherits Exception
        Public Sub New()
            MyBase.New("The user's context was not found.")
        End Sub
    End Class

    ''' <summary>The server has no licence for the code.</summary>
    Public Class NoLicenseAvailable
        Inherits Exception
        Public ReadOnly Property LicenseCode As String
        Public Sub New(LicenseCode As String)
            MyBase.New("No licence is available: " & LicenseCode)
            Me.LicenseCode = LicenseCode
        End Sub
    End Class

    Public Class NotFoundException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

End Namespace

Namespace API.Reports

    ''' <summary>
    ''' The pool of report applications. Reports here run inside the server stand-in, so the
    ''' pool holds no outside application: it only records whether it is open.
    ''' </summary>
    Public Class SBApplicationPool
        Private Shared FIsOpen As Boolean

        Public Shared ReadOnly Property IsOpen As Boolean
            Get
                Return FIsOpen
            End Get
        End Property

        Public Shared Sub Initialize()
            FIsOpen = True
        End Sub

        Public Shared Sub CloseAllApplication()
            FIsOpen = False
        End Sub
    End Class

End Namespace
