' Part of the stand-in for the maker's general library TelreLor.Foundation, which can't be had: the LRU cache that
' CacheFactory makes for SqlCe storage. The maker keeps it in a SQL Server Compact file; SQL CE does not run here,
' so SQLite stands in for it, through Mono's own provider Mono.Data.Sqlite, in the file that the connection string
' names ("Data Source=<file>"). Values are kept serialized with BinaryFormatter (the cache items are ISerializable),
' and so are keys, in one table shared by every cache of the file and told apart by the cache's name. Each entry
' carries a last-access number, so the LRU order and the capacity hold in the file itself: another repository opened
' on the same file, in this process or a later one, finds the entries and their order again. A stored value that no
' longer deserializes (an older build's type) is dropped and counts as a miss. Add and Update both store the value,
' as in MemoryLruRepository. Thread-safe: the repositories of one file take turns on one lock (see CacheFactory);
' other processes are kept apart by SQLite's own locking.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports Mono.Data.Sqlite
Imports TelreLor.Foundation.Data

Namespace TelreLor.Foundation.Cache

    Friend NotInheritable Class SqliteLruRepository(Of TKey, TValue)
        Implements IRepository(Of TKey, TValue)

        Private Const NextAccess As String = "(SELECT COALESCE(MAX(LastAccess), 0) + 1 FROM CacheEntries WHERE CacheName = @Name)"

        Private ReadOnly FName As String
        Private ReadOnly FCapacity As Integer
        Private ReadOnly FConnectionString As String
        Private ReadOnly FFileLock As Object

        ''' <summary>FileLock is shared by the repositories of this process that keep to the same file.</summary>
        Public Sub New(Name As String, Capacity As Integer, ConnectionString As String, FileLock As Object)
            FName = If(Name, String.Empty)
            FCapacity = Capacity
            FConnectionString = ConnectionString
            FFileLock = FileLock
            InTransaction(Sub(Tx)
                              Execute(Tx, "CREATE TABLE IF NOT EXISTS CacheEntries (CacheName TEXT NOT NULL, EntryKey BLOB NOT NULL, EntryValue BLOB NOT NULL, LastAccess INTEGER NOT NULL, PRIMARY KEY (CacheName, EntryKey))")
                              Execute(Tx, "CREATE INDEX IF NOT EXISTS CacheEntriesByAccess ON CacheEntries (CacheName, LastAccess)")
                              Trim(Tx)
                          End Sub)
        End Sub

        Public Function GetData(Key As TKey) As TValue Implements IRepository(Of TKey, TValue).GetData
            Dim KeyBytes As Byte() = Serialize(Key)
            Dim Found As Boolean = False
            Dim Value As TValue = Nothing
            InTransaction(Sub(Tx)
                              Dim Bytes = TryCast(Execute(Tx, "SELECT EntryValue FROM CacheEntries WHERE CacheName = @Name AND EntryKey = @Key", KeyBytes, Scalar:=True), Byte())
                              If Bytes Is Nothing Then Return
                              Try
                                  Value = DirectCast(Deserialize(Bytes), TValue)
                              Catch ex As SerializationException
                                  Execute(Tx, "DELETE FROM CacheEntries WHERE CacheName = @Name AND EntryKey = @Key", KeyBytes)
                                  Return
                              End Try
                              Execute(Tx, "UPDATE CacheEntries SET LastAccess = " & NextAccess & " WHERE CacheName = @Name AND EntryKey = @Key", KeyBytes)
                              Found = True
                          End Sub)
            If Not Found Then Throw New KeyNotFoundException(String.Format("The cache {0} holds no value for key {1}.", FName, Key))
            Return Value
        End Function

        Public Sub Add(Key As TKey, Value As TValue) Implements IRepository(Of TKey, TValue).Add
            Store(Key, Value)
        End Sub

        Public Sub Update(Key As TKey, Value As TValue) Implements IRepository(Of TKey, TValue).Update
            Store(Key, Value)
        End Sub

        Private Sub Store(Key As TKey, Value As TValue)
            Dim KeyBytes As Byte() = Serialize(Key), ValueBytes As Byte() = Serialize(Value)
            InTransaction(Sub(Tx)
                              Execute(Tx, "INSERT OR REPLACE INTO CacheEntries (CacheName, EntryKey, EntryValue, LastAccess) VALUES (@Name, @Key, @Value, " & NextAccess & ")", KeyBytes, ValueBytes)
                              Trim(Tx)
                          End Sub)
        End Sub

        ''' <summary>Drops all but the Capacity most recently used entries of this cache.</summary>
        Private Sub Trim(Tx As SqliteTransaction)
            Using Command As New SqliteCommand("DELETE FROM CacheEntries WHERE CacheName = @Name AND EntryKey IN (SELECT EntryKey FROM CacheEntries WHERE CacheName = @Name ORDER BY LastAccess DESC LIMIT -1 OFFSET @Capacity)", Tx.Connection, Tx)
                Command.Parameters.AddWithValue("@Name", FName)
                Command.Parameters.AddWithValue("@Capacity", FCapacity)
                Command.ExecuteNonQuery()
            End Using
        End Sub

        Private Sub InTransaction(Work As Action(Of SqliteTransaction))
            SyncLock FFileLock
                Using Connection As New SqliteConnection(FConnectionString)
                    Connection.Open()
                    Using Tx As SqliteTransaction = Connection.BeginTransaction()
                        Work(Tx)
                        Tx.Commit()
                    End Using
                End Using
            End SyncLock
        End Sub

        Private Function Execute(Tx As SqliteTransaction, Sql As String, Optional KeyBytes As Byte() = Nothing, Optional ValueBytes As Byte() = Nothing, Optional Scalar As Boolean = False) As Object
            Using Command As New SqliteCommand(Sql, Tx.Connection, Tx)
                Command.Parameters.AddWithValue("@Name", FName)
                If KeyBytes IsNot Nothing Then Command.Parameters.AddWithValue("@Key", KeyBytes)
                If ValueBytes IsNot Nothing Then Command.Parameters.AddWithValue("@Value", ValueBytes)
                If Scalar Then Return Command.ExecuteScalar()
                Command.ExecuteNonQuery()
                Return Nothing
            End Using
        End Function

        Private Shared Function Serialize(Value As Object) As Byte()
            Using Stream As New MemoryStream()
                Call New BinaryFormatter().Serialize(Stream, Value)
                Return Stream.ToArray()
            End Using
        End Function

        Private Shared Function Deserialize(Bytes As Byte()) As Object
            Using Stream As New MemoryStream(Bytes)
                Return New BinaryFormatter().Deserialize(Stream)
            End Using
        End Function

    End Class

End Namespace
