' Runs a periodic timer that expects Kick to be called at least once per period. At each tick, a
' missing kick since the previous tick stops the timer and calls WatchdogTimeout on the owning
' object. The kicked flag is then cleared.
Imports System.Threading

Namespace ShowstopperNet
Public Class ShowstopperNetWatchdog
    Private _timer As Timer
    Private _periodMs As Integer
    Private _stop As Boolean = False
    Private _kicked As Boolean = False
    Private _showstopper As ShowstopperNet
    Private _TimeoutMs As Integer

    Public Property TimeoutMs As Integer
        Get
            Return _TimeoutMs
        End Get
        Set(value As Integer)
            _TimeoutMs = value
        End Set
    End Property

    Public Sub New(showstopper As ShowstopperNet, periodMs As Integer)
        _periodMs = periodMs
        _showstopper = showstopper
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread for each tick. StopWatchdog takes effect only at the next tick,
    ''' which disposes the timer.
    ''' </summary>
    Private Sub Watchdog(state As Object)
        If _stop Then
            EndTimer()
        Else
            ' The first tick fires one period after start, so the first Kick must come within that
            ' time.
            If _kicked = False Then
                EndTimer()
                _showstopper.WatchdogTimeout()
            End If

            _kicked = False
        End If
    End Sub

    ''' <summary>
    ''' Any running timer is ended first, so only one timer drives the callback.
    ''' </summary>
    Public Sub StartWatchdog()
        If _timer IsNot Nothing Then
            EndTimer()
        End If
        _stop = False
        _timer = New Timer(AddressOf Watchdog, Nothing, _periodMs, _periodMs)
    End Sub

    Public Sub StopWatchdog()
        _stop = True
    End Sub

    Public Sub Kick()
        _kicked = True
    End Sub

    Private Sub EndTimer()
        ' Disable future callbacks from System.Threading.Timer.
        Try
            _timer.Change(Timeout.Infinite, Timeout.Infinite)
            _timer.Dispose()
        Catch ex As ObjectDisposedException
        End Try
    End Sub
End Class
End Namespace
