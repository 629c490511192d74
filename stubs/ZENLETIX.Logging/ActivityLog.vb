' Stand-in for the ZENLETIX.Logging library (not available): the application-wide activity log,
' written from the callers in the three parts. Entries are kept in Items (which the log viewer
' watches) and, once SetUp has opened the log file, written to it; Flush flushes the file.
Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.IO

Namespace ZENLETIX.Logging

    ''' <summary>
    ''' The activity log. Callers use the Shared members, or Instance.AddLogItem with their own
    ''' LogItem. Timers log from many threads, so every change runs under one lock.
    ''' </summary>
    Public Class ActivityLog

        ''' <summary>
        ''' The oldest entries leave Items beyond this count (they stay in the file), so a long
        ''' show does not grow the memory without end.
        ''' </summary>
        Private Const MaxItems As Integer = 10000

        Private Shared ReadOnly _lock As New Object()
        Private Shared ReadOnly _instance As New ActivityLog()
        Private Shared ReadOnly _items As New ObservableCollection(Of LogItem)()
        Private Shared _writer As StreamWriter

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance As ActivityLog
            Get
                Return _instance
            End Get
        End Property

        ''' <summary>
        ''' The entries kept in memory, oldest first. CollectionChanged is raised on the thread
        ''' that logged.
        ''' </summary>
        Public Shared ReadOnly Property Items As ObservableCollection(Of LogItem)
            Get
                Return _items
            End Get
        End Property

        ''' <summary>
        ''' Opens a new log file, ActivityLog_yyyyMMdd_HHmmss.log, in the ZENLETIX\Logs folder of
        ''' the local application data. A second call keeps the file already open.
        ''' </summary>
        Public Shared Sub SetUp()
            SyncLock _lock
                If _writer IsNot Nothing Then Return
                Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ZENLETIX", "Logs")
                Directory.CreateDirectory(folder)
                _writer = New StreamWriter(Path.Combine(folder, $"ActivityLog_{DateTime.Now:yyyyMMdd_HHmmss}.log"), True)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Writes the buffered lines to the log file.
        ''' </summary>
        Public Shared Sub Flush()
            SyncLock _lock
                If _writer IsNot Nothing Then _writer.Flush()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Adds the entry to Items and writes it to the file. Errors and worse are flushed at
        ''' once, so they reach the file even if the process dies next.
        ''' </summary>
        Public Sub AddLogItem(item As LogItem)
            SyncLock _lock
                _items.Add(item)
                If _items.Count > MaxItems Then _items.RemoveAt(0)
                If _writer IsNot Nothing Then
                    _writer.WriteLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}{vbTab}{item.Severity}{vbTab}{item.Subject}{vbTab}{item.Message}")
                    If item.Severity <= TraceEventType.Error Then _writer.Flush()
                End If
            End SyncLock
        End Sub

        Public Shared Sub LogInfo(sender As Object, message As String)
            _instance.AddLogItem(New LogItem(sender, message, TraceEventType.Information))
        End Sub

        Public Shared Sub LogTrace(sender As Object, message As String)
            _instance.AddLogItem(New LogItem(sender, message, TraceEventType.Verbose))
        End Sub

        Public Shared Sub LogDebug(sender As Object, message As String)
            _instance.AddLogItem(New LogItem(sender, message, TraceEventType.Verbose))
        End Sub

        Public Shared Sub LogWarn(sender As Object, message As String)
            _instance.AddLogItem(New LogItem(sender, message, TraceEventType.Warning))
        End Sub

        Public Shared Sub LogError(sender As Object, message As String)
            _instance.AddLogItem(New LogItem(sender, message, TraceEventType.Error))
        End Sub

        ''' <summary>
        ''' Logs the whole exception text as an error. Without a subject the exception's type
        ''' name is the subject.
        ''' </summary>
        Public Shared Sub LogException(ex As Exception, Optional subject As String = Nothing)
            _instance.AddLogItem(New LogItem(If(subject, ex.GetType().Name), ex.ToString(), TraceEventType.Error))
        End Sub

    End Class

End Namespace
