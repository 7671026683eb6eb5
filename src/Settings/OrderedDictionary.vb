' Provides a generic IDictionary that keeps insertion order by wrapping the non-generic
' System.Collections.Specialized.OrderedDictionary, which stores pairs as untyped DictionaryEntry
' objects. Reads convert entries back with CType, enumeration rebuilds KeyValuePair values in
' insertion order, and ItemByIndex reaches entries by position. Keys and Values are exposed
' through the nested KVCollection, a read-only wrapper created on first use and cached in FKeys
' and FValues. Key lookups use an invariant-culture, case-insensitive string comparer.
Namespace Settings
    Public Class OrderedDictionary(Of TKey, TValue)
        Implements IDictionary(Of TKey, TValue)

        Private FDict As System.Collections.Specialized.OrderedDictionary
        Private FKeys As KVCollection(Of TKey)
        Private FValues As KVCollection(Of TValue)

        Public Sub New()
            ' The comparer makes string keys match regardless of case, so "Name" and "NAME" are
            ' the same key, and adding both throws ArgumentException.
            FDict = New System.Collections.Specialized.OrderedDictionary(StringComparer.InvariantCultureIgnoreCase)
        End Sub

        Public Sub New(ByVal CopyFrom As OrderedDictionary(Of TKey, TValue))
            ' Copies entries one by one in the source's enumeration order, so the copy keeps the
            ' same order; the count only presizes the store.
            FDict = New System.Collections.Specialized.OrderedDictionary(CopyFrom.Count, StringComparer.InvariantCultureIgnoreCase)
            For Each Item As KeyValuePair(Of TKey, TValue) In CopyFrom
                FDict.Add(Item.Key, Item.Value)
            Next
        End Sub
        Public Sub Add(item As System.Collections.Generic.KeyValuePair(Of TKey, TValue)) Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of TKey, TValue)).Add
            ' Goes straight to the inner Add, which throws ArgumentException for a key already
            ' present, compared ignoring case.
            FDict.Add(item.Key, item.Value)
        End Sub

        Public Sub Clear() Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of TKey, TValue)).Clear
            FDict.Clear()
        End Sub

        Public Function Contains(item As System.Collections.Generic.KeyValuePair(Of TKey, TValue)) As Boolean Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of TKey, TValue)).Contains
            ' A pair counts as contained only when the key exists and the stored value equals
            ' item.Value by Object.Equals; for a missing key the value is never compared.
            If Not FDict.Contains(item.Key) Then Return False
            Return Object.Equals(FDict.Item(item.Key), item.Value)
        End Function

        Public Sub CopyTo(array() As System.Collections.Generic.KeyValuePair(Of TKey, TValue), arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of TKey, TValue)).CopyTo
            ' The inner dictionary holds DictionaryEntry items, so each is copied as a pair.
            For Each Item As KeyValuePair(Of TKey, TValue) In Me
                array(arrayIndex) = Item
                arrayIndex += 1
            Next
        End Sub

        Public ReadOnly Property Count As Integer Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of TKey, TValue)).Count
            Get
                Return FDict.Count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of TKey, TValue)).IsReadOnly
            Get
                Return FDict.IsReadOnly
            End Get
        End Property

        Public Function Remove(item As System.Collections.Generic.KeyValuePair(Of TKey, TValue)) As Boolean Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of TKey, TValue)).Remove
            Return Remove1(item.Key)
        End Function

        Public Sub Add(key As TKey, value As TValue) Implements System.Collections.Generic.IDictionary(Of TKey, TValue).Add
            FDict.Add(key, value)
        End Sub

        Public Function ContainsKey(key As TKey) As Boolean Implements System.Collections.Generic.IDictionary(Of TKey, TValue).ContainsKey
            Return FDict.Contains(key)
        End Function

        Public Property Item(key As TKey) As TValue Implements System.Collections.Generic.IDictionary(Of TKey, TValue).Item
            Get
                ' For a missing key the inner indexer yields Nothing, which CType turns into
                ' TValue's default, so this getter does not throw; TryGetValue gives a separate
                ' found flag.
                Return CType(FDict.Item(key), TValue)
            End Get
            Set(value As TValue)
                ' Setting replaces the value of an existing key in place, keeping its position, or
                ' appends a new key at the end.
                FDict.Item(key) = value
            End Set
        End Property

        Public ReadOnly Property Keys As System.Collections.Generic.ICollection(Of TKey) Implements System.Collections.Generic.IDictionary(Of TKey, TValue).Keys
            Get
                ' Created on first access and cached; the wrapper holds the collection returned by
                ' the inner Keys rather than building its own list.
                If FKeys Is Nothing Then FKeys = New KVCollection(Of TKey)(FDict.Keys)
                Return FKeys
            End Get
        End Property

        Public Function Remove1(key As TKey) As Boolean Implements System.Collections.Generic.IDictionary(Of TKey, TValue).Remove
            ' Checks first so the result tells whether a key was actually removed.
            If Not FDict.Contains(key) Then Return False
            FDict.Remove(key)
            Return True
        End Function

        Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean Implements System.Collections.Generic.IDictionary(Of TKey, TValue).TryGetValue
            ' Two lookups, ContainsKey then Item; on a miss, value is set to TValue's default and
            ' False is returned.
            If ContainsKey(key) Then
                value = Me.Item(key)
                Return True
            Else
                value = Nothing
                Return False
            End If
        End Function

        Public ReadOnly Property Values As System.Collections.Generic.ICollection(Of TValue) Implements System.Collections.Generic.IDictionary(Of TKey, TValue).Values
            Get
                If FValues Is Nothing Then FValues = New KVCollection(Of TValue)(FDict.Values)
                Return FValues
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of System.Collections.Generic.KeyValuePair(Of TKey, TValue)) Implements System.Collections.Generic.IEnumerable(Of System.Collections.Generic.KeyValuePair(Of TKey, TValue)).GetEnumerator
            ' Each inner entry is cast to DictionaryEntry and rebuilt as a KeyValuePair in
            ' insertion order; key and value go through CType, so they must convert to TKey and
            ' TValue.
            Return FDict.Cast(Of Object)().Select(Function(Item) DirectCast(Item, DictionaryEntry)).Select(Function(Item) New KeyValuePair(Of TKey, TValue)(CType(Item.Key, TKey), CType(Item.Value, TValue))).GetEnumerator()
        End Function

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' The non-generic enumerator comes straight from the inner dictionary, so it yields
            ' DictionaryEntry values rather than KeyValuePair.
            Return FDict.GetEnumerator()
        End Function

        Public Function ItemByIndex(ByVal Index As Integer) As TValue
            ' The Integer argument is a zero-based insertion position, not a key; the inner
            ' indexer throws ArgumentOutOfRangeException outside 0 to Count - 1.
            Return FDict.Item(Index)
        End Function

        ''' <summary>
        ''' Read-only view over a non-generic ICollection: Count, CopyTo and enumeration pass
        ''' through to the wrapped collection, and enumeration casts each element to T.
        ''' </summary>
        Public Class KVCollection(Of T)
            Implements System.Collections.Generic.ICollection(Of T)

            Private FColl As ICollection
            Friend Sub New(ByVal Coll As ICollection)
                FColl = Coll
            End Sub

            Public Sub Add(item As T) Implements System.Collections.Generic.ICollection(Of T).Add
                Throw New NotImplementedException()
            End Sub

            Public Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
                Throw New NotImplementedException()
            End Sub

            Public Function Contains(item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
                Throw New NotImplementedException()
            End Function

            Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
                FColl.CopyTo(array, arrayIndex)
            End Sub

            Public ReadOnly Property Count As Integer Implements System.Collections.Generic.ICollection(Of T).Count
                Get
                    Return FColl.Count
                End Get
            End Property

            Public ReadOnly Property IsReadOnly As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
                Get
                    Return True
                End Get
            End Property

            Public Function Remove(item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
                Throw New NotImplementedException()
            End Function

            Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
                Return FColl.Cast(Of T)().GetEnumerator()
            End Function

            Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                Return FColl.GetEnumerator()
            End Function
        End Class
    End Class
End Namespace
