' Part of the stand-in for the maker's general library TelreLor.Foundation, which can't be had: the LRU cache that
' CacheFactory makes for Memory storage. It holds at most Capacity values and drops the least recently used one
' (GetData, Add and Update count as use). Add and Update both store the value, whether the key is held or not: two
' requests that miss at once both Add, and an entry may be dropped between a caller's GetData and its Update.
' Thread-safe.
Imports System.Collections.Generic
Imports TelreLor.Foundation.Data

Namespace TelreLor.Foundation.Cache

    Friend NotInheritable Class MemoryLruRepository(Of TKey, TValue)
        Implements IRepository(Of TKey, TValue)

        Private ReadOnly FCapacity As Integer
        Private ReadOnly FNodes As New Dictionary(Of TKey, LinkedListNode(Of KeyValuePair(Of TKey, TValue)))
        ' Most recently used first.
        Private ReadOnly FOrder As New LinkedList(Of KeyValuePair(Of TKey, TValue))

        Public Sub New(Capacity As Integer)
            FCapacity = Capacity
        End Sub

        Public Function GetData(Key As TKey) As TValue Implements IRepository(Of TKey, TValue).GetData
            SyncLock FNodes
                Dim Node As LinkedListNode(Of KeyValuePair(Of TKey, TValue)) = Nothing
                If Not FNodes.TryGetValue(Key, Node) Then Throw New KeyNotFoundException(String.Format("The cache holds no value for key {0}.", Key))
                FOrder.Remove(Node)
                FOrder.AddFirst(Node)
                Return Node.Value.Value
            End SyncLock
        End Function

        Public Sub Add(Key As TKey, Value As TValue) Implements IRepository(Of TKey, TValue).Add
            Store(Key, Value)
        End Sub

        Public Sub Update(Key As TKey, Value As TValue) Implements IRepository(Of TKey, TValue).Update
            Store(Key, Value)
        End Sub

        Private Sub Store(Key As TKey, Value As TValue)
            SyncLock FNodes
                Dim Node As LinkedListNode(Of KeyValuePair(Of TKey, TValue)) = Nothing
                If FNodes.TryGetValue(Key, Node) Then FOrder.Remove(Node)
                FNodes(Key) = FOrder.AddFirst(New KeyValuePair(Of TKey, TValue)(Key, Value))
                While FNodes.Count > FCapacity
                    FNodes.Remove(FOrder.Last.Value.Key)
                    FOrder.RemoveLast()
                End While
            End SyncLock
        End Sub

    End Class

End Namespace
