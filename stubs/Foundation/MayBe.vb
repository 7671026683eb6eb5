' Stand-in for TelreLor.Foundation.Monads.MayBe, part of the maker's general library TelreLor.Foundation, which
' can't be had: null-safe chaining; [With] applies Evaluator to Input, or gives Nothing (TOut's default) when
' Input is Nothing.
Namespace TelreLor.Foundation.Monads

    Public NotInheritable Class MayBe

        Private Sub New()
        End Sub

        Public Shared Function [With](Of TIn, TOut)(Input As TIn, Evaluator As Func(Of TIn, TOut)) As TOut
            If Input Is Nothing Then Return Nothing
            Return Evaluator(Input)
        End Function

    End Class

End Namespace
