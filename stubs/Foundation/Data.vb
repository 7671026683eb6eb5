' Stand-in for TelreLor.Foundation.Data, part of the maker's general library TelreLor.Foundation, which can't be
' had: the kinds of storage a repository can live in and the repository interface (a keyed store of values;
' GetData throws KeyNotFoundException for a key it does not hold).
Imports System.Collections.Generic

Namespace TelreLor.Foundation.Data

    Public Enum StorageType
        SqlCe
        Memory
    End Enum

    Public Interface IRepository(Of TKey, TValue)
        ''' <summary>Throws KeyNotFoundException when Key is not held.</summary>
        Function GetData(Key As TKey) As TValue
        Sub Add(Key As TKey, Value As TValue)
        Sub Update(Key As TKey, Value As TValue)
    End Interface

End Namespace
