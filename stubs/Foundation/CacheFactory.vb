' Stand-in for TelreLor.Foundation.Cache.CacheFactory, part of the maker's general library TelreLor.Foundation,
' which can't be had: makes the repositories that cache values, here LRU caches of a given capacity kept in memory
' (Memory storage) or in a database file (SqlCe storage, see SqliteLruRepository.vb).
Imports System.Collections.Concurrent
Imports TelreLor.Foundation.Data

Namespace TelreLor.Foundation.Cache

    Public Enum CacheAlgorithm
        LRU
    End Enum

    Public NotInheritable Class CacheFactory
        Inherits Patterns.Singleton(Of CacheFactory)

        ' One lock per database file, shared by the repositories kept in it: in this process they take turns on it
        ' instead of waiting on SQLite's file lock, which Mono.Data.Sqlite does by sleeping and retrying.
        Private ReadOnly FFileLocks As New ConcurrentDictionary(Of String, Object)(StringComparer.Ordinal)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Name tells apart the caches kept in one database file; ConnectionString is "Data Source=&lt;file&gt;" for
        ''' SqlCe storage and is not used for Memory storage.
        ''' </summary>
        Public Function CreateRepository(Of TKey, TValue)(Name As String, Algorithm As CacheAlgorithm, Capacity As Integer, Storage As StorageType, ConnectionString As String) As IRepository(Of TKey, TValue)
            If Algorithm <> CacheAlgorithm.LRU Then Throw New ArgumentOutOfRangeException(NameOf(Algorithm))
            If Capacity <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(Capacity))
            Select Case Storage
                Case StorageType.Memory
                    Return New MemoryLruRepository(Of TKey, TValue)(Capacity)
                Case StorageType.SqlCe
                    Return New SqliteLruRepository(Of TKey, TValue)(Name, Capacity, ConnectionString, FFileLocks.GetOrAdd(ConnectionString, Function(Key) New Object))
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(Storage))
            End Select
        End Function

    End Class

End Namespace
