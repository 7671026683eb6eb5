Imports TelreLor.WebAccess.API.Diagnostics


Namespace Diagnostics

  Public Class CounterSampler : Implements IDisposable

#Region "Fields"

    Private WithEvents FSampleTimer As Timers.Timer
    '''<summary>Список всех счетчиков в данной категории</summary>
    Private FCounters As IEnumerable(Of API.Diagnostics.Counter)
    ''' <summary>Шаблон имени файла журнала</summary>
    Private Const LOG_FILE_NAME As String = "{0}.counters.{1}.{2}"
    ''' <summary>Макс. количество записей в одном файле (1 строка = 1 запись/сэмплирование всех счетчиков/,принимая что счетчиков в категории не более 10 тыс</summary>
    Private Const LOG_FILE_MAX_LINES As Integer = 8000
    ''' <summary>Были ли уже записаны заголовки полей в журнал</summary>
    Private FIsHeadersWrote As Boolean
    ''' <summary>Категория счетчиков</summary>
    Private FCategory As String
    ''' <summary>Внутренний объект для обеспечения сериализованной записи в файл журнала</summary>
    Private FLog As DiagnosticLog

#End Region

#Region "Properties"

    Public ReadOnly Property Category As String
      Get
        Return FCategory
      End Get
    End Property

    Public ReadOnly Property Log As DiagnosticLog
      Get
        Return FLog
      End Get
    End Property

    Public Property IsEnabled As Boolean
      Set(value As Boolean)
        FSampleTimer.Enabled = value
      End Set
      Get
        Return FSampleTimer.Enabled
      End Get
    End Property

#End Region

#Region "Public"

    Public Sub Start()
      FSampleTimer.Start()
      ' Только константа поэтому пишу сразу при старте
      If Not FIsHeadersWrote Then
        Dim headers As String = "Date" & ";" & "Time"
        For Each Counter In FCounters
          headers &= ";" & Counter.Name
        Next
        Log.LogString(headers)
        FIsHeadersWrote = True
      End If
    End Sub

    Public Sub [Stop]()
      FSampleTimer.Stop()
    End Sub

    Public Sub New(Category As String, LogFolderPath As String, SampleIntervalMins As Integer)
      Dim LogFileName As String = String.Format(LOG_FILE_NAME, Net.Dns.GetHostName(), Category, Date.Now.ToString("yyyyMMdd_HHmmss"))
      FSampleTimer = New Timers.Timer(SampleIntervalMins * 60 * 1000)
      FCategory = Category
      FCounters = API.Application.DiagnosticCounters(Category)
      FLog = New DiagnosticLog(IO.Path.Combine(LogFolderPath, LogFileName), ".csv", LOG_FILE_MAX_LINES)
      FIsHeadersWrote = False
    End Sub

#End Region

#Region "Methods"

    Private Sub SampleProc() Handles FSampleTimer.Elapsed
      Dim logOutput As String = Date.Now.ToShortDateString & ";" & Date.Now.ToShortTimeString
      For Each Counter In FCounters
        If Double.IsNaN(Counter.Value) Then
          logOutput &= ";"
        Else
          logOutput &= ";" & Counter.Value
        End If
      Next
      Log.LogString(logOutput)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not disposedValue Then
        If disposing Then
          FSampleTimer.Dispose()
          FLog.Dispose()
        End If
      End If
      disposedValue = True
    End Sub

#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub
#End Region

  End Class

End Namespace
