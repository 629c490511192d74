Imports System.Threading

''' <summary>
''' Watches one motor for the Switchboard: the switchboard kicks it on every OK reply from the motor;
''' if no kick arrives within a timeout it raises WatchdogTimeout for that motor and stops. The
''' first window after StartTimer is SlowTimeoutMS, so a motor has time for its first reply; after
''' that every FastTimeoutMS must bring a kick. Unlike ConnectionWatchdog, which any reply on a
''' connection kicks, only the switchboard's group replies count here.
''' </summary>
Public Class Watchdog
    ''' <summary>
    ''' Raised from the System.Threading.Timer callback, on a thread-pool thread.
    ''' </summary>
    Public Event WatchdogTimeout(sender As Watchdog, motor As Motor)

    Private ReadOnly _motor As Motor
    Private ReadOnly _fastTimeoutMS As Integer
    Private ReadOnly _slowTimeoutMS As Integer
    Private ReadOnly _timerLock As New Object
    Private _timer As Timer
    Private _kicked As Boolean

    Public Sub New(motor As Motor, fastTimeoutMS As Integer, slowTimeoutMS As Integer)
        _motor = motor
        _fastTimeoutMS = fastTimeoutMS
        _slowTimeoutMS = slowTimeoutMS
    End Sub

    ''' <summary>
    ''' Lets the watchdog know the motor is still there.
    ''' </summary>
    Public Sub Kick()
        _kicked = True
    End Sub

    ''' <summary>
    ''' Does nothing while the timer runs.
    ''' </summary>
    Public Sub StartTimer()
        SyncLock _timerLock
            If _timer Is Nothing Then
                _kicked = False
                _timer = New Timer(AddressOf TimerElapsed, Nothing, _slowTimeoutMS, _fastTimeoutMS)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Kicks are ignored and no timeout is raised until StartTimer runs again.
    ''' </summary>
    Public Sub StopTimer()
        SyncLock _timerLock
            If _timer IsNot Nothing Then
                _timer.Dispose()
                _timer = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each tick consumes one kick; a tick without one is a timeout.
    ''' </summary>
    Private Sub TimerElapsed(state As Object)
        If _kicked Then
            _kicked = False
            Return
        End If
        StopTimer()
        RaiseEvent WatchdogTimeout(Me, _motor)
    End Sub
End Class
