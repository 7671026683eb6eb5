Imports TelreLor.WebAccess.Diagnostics


Namespace Diagnostics

  Public Class ClientLog : Implements IDisposable

#Region "Fields"

    Private Const LOG_FILE_NAME As String = "ClientLog"
    ''' <summary>
    ''' Line limit handed to DiagnosticLog, which moves on to the next numbered file once a batch
    ''' takes the count past it.
    ''' </summary>
    Private Const LOG_FILE_MAX_LINES As Integer = 6000

    ''' <summary>Путь к папке с файлами журнала</summary>
    Private FLogFolderPath As Object
    ''' <summary>Внутренний объект для обеспечения сериализованной записи в файл журнала</summary>
    Private FLog As DiagnosticLog = Nothing

    Private FIsEnabled As Boolean

#End Region

#Region "Properties"

    Private ReadOnly Property Log As DiagnosticLog
      Get
        Return FLog
      End Get
    End Property

    ''' <summary>
    ''' Only stored and returned here; neither write method reads it.
    ''' </summary>
    Public Property IsEnabled As Boolean
      Set(value As Boolean)
        FIsEnabled = value
      End Set
      Get
        Return FIsEnabled
      End Get
    End Property

#End Region

#Region "Public"

    Public Sub New(LogFolderPath As String, IsEnabled As Boolean)
      FIsEnabled = IsEnabled
      FLogFolderPath = LogFolderPath
    End Sub

    Public Sub WriteSeparator(UserName As String)
      ' The log is created on first write, so an instance that never writes opens no file; the
      ' base name is the folder plus "ClientLog." and the creation time as yyyy.MM.dd_HH.mm.ss,
      ' and DiagnosticLog then appends "_0.log", "_1.log" and so on.
      If FLog Is Nothing Then
        FLog = New DiagnosticLog(IO.Path.Combine(FLogFolderPath, LOG_FILE_NAME & "." & Date.Now.ToString("yyyy.MM.dd_HH.mm.ss")), ".log", LOG_FILE_MAX_LINES)
      End If
      ' Uses the same seven tab-separated columns as Write, filled with dashes, so the user name
      ' sits in the same column it occupies in Write lines.
      Log.LogString("-----------" & vbTab & "-----------" & vbTab & "-" & vbTab & "-----------" & vbTab & "------------" & vbTab & UserName & vbTab & "------------")
    End Sub


    Public Sub Write(ActionDate As Date, LogLevel As String, Tag As String, Message As String, UserName As String, UserAgent As String)
      If FLog Is Nothing Then
        FLog = New DiagnosticLog(IO.Path.Combine(FLogFolderPath, LOG_FILE_NAME & "." & Date.Now.ToString("yyyy.MM.dd_HH.mm.ss")), ".log", LOG_FILE_MAX_LINES)
      End If
      ' Columns are date, time, level, tag, message, user and agent; milliseconds are appended
      ' unpadded, so 5 ms gives ".5" and 50 ms gives ".50".
      Log.LogString(ActionDate.ToString(API.Application.DefaultCulture.DateTimeFormat.ShortDatePattern) & vbTab & _
                    ActionDate.ToString(API.Application.DefaultCulture.DateTimeFormat.LongTimePattern) & "." & _
                    ActionDate.Millisecond & vbTab & _
                    LogLevel & vbTab & _
                    Tag & vbTab & _
                    Message & vbTab & _
                    UserName & vbTab & _
                    UserAgent)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Disposing the DiagnosticLog writes out any queued lines and closes its file; when no write
    ''' ever happened there is nothing to release.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not disposedValue Then
        If disposing Then
          ' освобождаем управляемые ресурсы
          If FLog IsNot Nothing Then
            FLog.Dispose()
          End If
        End If
      End If
      disposedValue = True
    End Sub

#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean ' Для определения избыточных вызовов

    ' Этот код добавлен Visual Basic для правильной реализации шаблона высвобождаемого класса.
    Public Sub Dispose() Implements IDisposable.Dispose
      ' Не изменяйте этот код. Поместите код очистки выше в Dispose(disposing As Boolean).
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub
#End Region

  End Class

End Namespace
