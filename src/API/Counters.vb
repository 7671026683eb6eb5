Namespace API.Diagnostics

    ''' <summary>A named value of the application that the counter samplers write.</summary>
    Public MustInherit Class Counter
        Public ReadOnly Property Category As String
        Public ReadOnly Property Name As String

        Protected Sub New(Category As String, Name As String)
            Me.Category = Category
            Me.Name = Name
        End Sub

        ''' <summary>
        ''' Subclasses compute the value each time it is read, so a reading reflects the state at
        ''' that moment and not a stored snapshot.
        ''' </summary>
        Public MustOverride ReadOnly Property Value As Double
    End Class

    Public Class SimpleCounter
        Inherits Counter

        ''' <summary>
        ''' Changed only through Interlocked, so concurrent Increment and Decrement calls never lose
        ''' a step. It goes below zero if decrements outnumber increments.
        ''' </summary>
        Private FValue As Long

        Public Sub New(Category As String, Name As String)
            MyBase.New(Category, Name)
        End Sub

        Public Sub Increment()
            Threading.Interlocked.Increment(FValue)
        End Sub

        Public Sub Decrement()
            Threading.Interlocked.Decrement(FValue)
        End Sub

        Public Overrides ReadOnly Property Value As Double
            Get
                ' Interlocked.Read gives an untorn 64-bit read even in a 32-bit process. The Long
                ' then widens to Double implicitly.
                Return Threading.Interlocked.Read(FValue)
            End Get
        End Property
    End Class

    ''' <summary>Numerator over denominator; NaN while the denominator is 0.</summary>
    Public Class RatioCounter
        Inherits Counter

        Private ReadOnly FNumerator As Counter
        Private ReadOnly FDenominator As Counter

        Public Sub New(Category As String, Name As String, Numerator As Counter, Denominator As Counter)
            MyBase.New(Category, Name)
            FNumerator = Numerator
            FDenominator = Denominator
        End Sub

        Public Overrides ReadOnly Property Value As Double
            Get
                ' The denominator is read once, so the zero test and the division use the same
                ' sample. With 3 over 4 the result is 0.75.
                Dim Denominator = FDenominator.Value
                If Denominator = 0 Then Return Double.NaN
                Return FNumerator.Value / Denominator
            End Get
        End Property
    End Class

End Namespace
