Imports System.Timers

''' <summary>
''' The pendant's hold-to-run watchdog. While it runs, each Kick starts the timeout again; when no
''' kick comes within the timeout, it stops and raises HtrWatchdogTimeout once.
''' </summary>
Public Class HtrWatchdog

    Public Event HtrWatchdogTimeout(sender As HtrWatchdog)

    Private ReadOnly _lock As New Object()
    Private ReadOnly _timer As Timer

    ''' <param name="timeout">The time allowed between kicks, in milliseconds.</param>
    Public Sub New(timeout As Integer)
        _timer = New Timer(timeout) With {.AutoReset = False}
        AddHandler _timer.Elapsed, AddressOf TimerElapsed
    End Sub

    ''' <summary>
    ''' Starts the timeout again while the watchdog runs. A stopped watchdog stays stopped.
    ''' </summary>
    Public Sub Kick()
        SyncLock _lock
            If _timer.Enabled Then
                _timer.Stop()
                _timer.Start()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Starts the watchdog, with the whole timeout ahead.
    ''' </summary>
    Public Sub StartTimer()
        SyncLock _lock
            _timer.Stop()
            _timer.Start()
        End SyncLock
    End Sub

    Public Sub StopTimer()
        SyncLock _lock
            _timer.Stop()
        End SyncLock
    End Sub

    Private Sub TimerElapsed(sender As Object, e As ElapsedEventArgs)
        RaiseEvent HtrWatchdogTimeout(Me)
    End Sub

End Class
