' Stand-in for TelreLor.Foundation.Patterns.Singleton, part of the maker's general library TelreLor.Foundation,
' which can't be had. A base class whose Shared Instance makes one T on first use, thread-safe, through T's
' parameterless constructor, public or not, found by reflection (T need not have a public New).
Imports System.Reflection
Imports System.Runtime.ExceptionServices

Namespace TelreLor.Foundation.Patterns

    Public MustInherit Class Singleton(Of T As Singleton(Of T))

        Private Shared FInstance As T
        Private Shared ReadOnly FLock As New Object

        Public Shared ReadOnly Property Instance As T
            Get
                SyncLock FLock
                    If FInstance Is Nothing Then FInstance = Create()
                    Return FInstance
                End SyncLock
            End Get
        End Property

        Private Shared Function Create() As T
            Dim Ctor As ConstructorInfo = GetType(T).GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing)
            If Ctor Is Nothing Then Throw New MissingMethodException(GetType(T).FullName, ".ctor")
            Try
                Return DirectCast(Ctor.Invoke(Nothing), T)
            Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Throw
            End Try
        End Function

    End Class

End Namespace
