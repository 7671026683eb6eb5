Imports System.Collections.Concurrent
Imports System.Threading

Namespace Diagnostics

  ''' <summary>
  ''' Queues entries in memory from any thread and lets one shared background thread write every
  ''' instance's queue to numbered files.
  ''' </summary>
  Public Class DiagnosticLog : Implements IDisposable

#Region "Shared Fields"

    Private Const THREAD_LOOP_TRY_ENTER_LOCK_TIMEOUT_MS As Integer = 500
    ''' <summary>
    ''' Queued entries wait up to about this long before a pass writes them.
    ''' </summary>
    Private Const THREAD_LOOP_SLEEP_PERIOD_MS As Integer = 2 * 1000

    Private Shared FLogThread As Thread
    ''' <summary>
    ''' Every live instance that the loop thread drains; it is read under the read lock and changed
    ''' only under the write lock.
    ''' </summary>
    Private Shared FInstances As List(Of DiagnosticLog) = New List(Of DiagnosticLog)
    Private Shared FInstancesLock As ReaderWriterLockSlim = New ReaderWriterLockSlim()

    ''' <summary>
    ''' Runs once per process, so a single loop thread serves all instances; as a background thread
    ''' it does not keep the process alive.
    ''' </summary>
    Shared Sub New()
      FLogThread = New Thread(AddressOf LogLoop)
      FLogThread.IsBackground = True
      FLogThread.Name = "DiagnosticLogLoop"
      FLogThread.Start()
    End Sub

#End Region

#Region "Instance Fields"

    ''' <summary>
    ''' A concurrent queue lets callers enqueue from any thread while the loop thread dequeues, with
    ''' no lock on this path.
    ''' </summary>
    Private FEntriesQueue As ConcurrentQueue(Of Object)
    Private FLogFileName As String
    Private FLogFileExt As String
    Private FLogFileNumber As Integer
    Private FLogFileLineCount As Integer
    Private FLogFileMaxLineCount As Integer
    Private FLogFileStream As IO.FileStream
    Private FLogFileWriter As IO.StreamWriter

#End Region

#Region "Public"

    Public Sub New(LogFileName As String, Optional LogFileExt As String = ".log", Optional LogFileMaxLineCount As Integer = 10000)
      FLogFileName = LogFileName
      FLogFileExt = LogFileExt
      FLogFileNumber = 0
      FLogFileMaxLineCount = LogFileMaxLineCount
      FLogFileLineCount = 0
      FEntriesQueue = New ConcurrentQueue(Of Object)
      FLogFileStream = Nothing
      FLogFileWriter = Nothing
      ' The write lock keeps this Add from changing the list while the loop thread is enumerating
      ' it under the read lock.
      FInstancesLock.EnterWriteLock()
      Try
        FInstances.Add(Me)
      Finally
        FInstancesLock.ExitWriteLock()
      End Try
    End Sub

    ''' <summary>
    ''' ToString is called later on the loop thread, so the text written is whatever the entry gives
    ''' at that point.
    ''' </summary>
    Public Sub LogString(Entry As Object)
      FEntriesQueue.Enqueue(Entry)
    End Sub

#End Region

#Region "Methods"

    Private Shared Sub WriteLogLines(LogInstance As DiagnosticLog)
      With LogInstance
        ' Counting first limits the pass to what was queued at its start, so entries that keep
        ' arriving cannot hold the loop on one instance.
        Dim entriesCount As Integer = .FEntriesQueue.Count()
        If entriesCount > 0 Then
          If .FLogFileStream Is Nothing Then
            Dim logFileFullName As String = .FLogFileName & "_" & .FLogFileNumber.ToString() & .FLogFileExt
            ' FileMode.Create replaces any existing file of the same name, and FileShare.Read lets
            ' others read the file while it is being written.
            .FLogFileStream = New IO.FileStream(logFileFullName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
          End If
          If .FLogFileWriter Is Nothing Then
            .FLogFileWriter = New IO.StreamWriter(.FLogFileStream, Text.Encoding.UTF8)
            ' AutoFlush pushes each line to the file as it is written.
            .FLogFileWriter.AutoFlush = True
          End If
          Dim ItemToLog As Object
          Do While entriesCount > 0
            ItemToLog = Nothing
            If .FEntriesQueue.TryDequeue(ItemToLog) Then
              .FLogFileWriter.WriteLine(ItemToLog.ToString())
              .FLogFileLineCount += 1
            End If
            entriesCount -= 1
          Loop
          ' Checked only after a whole batch and with ">", so with a limit of 6000, a file at 5990
          ' that takes 50 more lines ends at 6040 and the next batch goes to the next number.
          If .FLogFileLineCount > .FLogFileMaxLineCount Then
            .FLogFileNumber += 1
            .FLogFileLineCount = 0
            .FLogFileWriter.Close() : .FLogFileWriter = Nothing
            .FLogFileStream.Close() : .FLogFileStream = Nothing
          End If
        End If
      End With
    End Sub


    Private Shared Sub LogLoop()
      Do
        ' A timed try means a writer holding the lock makes the loop skip only this pass, not
        ' block.
        If FInstancesLock.TryEnterReadLock(THREAD_LOOP_TRY_ENTER_LOCK_TIMEOUT_MS) Then
          Try
            For Each LogInstance As DiagnosticLog In FInstances
              Try
                WriteLogLines(LogInstance)
              Catch ex As Exception
                ' Do not crash thread, nor hold up the other logs!
              End Try
            Next
          Finally
            FInstancesLock.ExitReadLock()
          End Try
        Else
          ' Ignore ReadLock try failure, so just try again next time
        End If
        Thread.Sleep(THREAD_LOOP_SLEEP_PERIOD_MS)
      Loop
    End Sub


    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not disposedValue Then
        If disposing Then
          Try
            ' Leaving the list first keeps the loop thread from writing this instance while the
            ' final flush below runs.
            FInstancesLock.EnterWriteLock()
            Try
              FInstances.Remove(Me)
            Finally
              FInstancesLock.ExitWriteLock()
            End Try
            If FEntriesQueue.Count() > 0 Then
              WriteLogLines(Me)
            End If
          Catch ex As Exception

          Finally
            ' Closed even when the final flush throws, so the file handle is released either way.
            If FLogFileWriter IsNot Nothing Then FLogFileWriter.Close() : FLogFileWriter = Nothing
            If FLogFileStream IsNot Nothing Then FLogFileStream.Close() : FLogFileStream = Nothing
          End Try
        End If
      End If
      Me.disposedValue = True
    End Sub

#End Region

#Region " IDisposable Support "

    Private disposedValue As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
      ' Не изменяйте этот код. Поместите код очистки выше в Dispose(disposing As Boolean).
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

#End Region

  End Class

End Namespace
