' Delays loading of the executee by DelayMs after the trigger goes. DoTriggerGo ends the Go state
' and then takes one of two paths. With a zero delay it loads at once on the caller's thread.
' Otherwise it starts a one-shot System.Timers.Timer, and DelayTimerElapsed does the load when it
' fires. Unload, SoftStop, EStopHappened and a faulted executor all cancel a pending delay through
' DisposeTimer. DisposeTimer and the Elapsed handler take the same _timerLock, so a stop that
' races the timer either removes the timer before the handler checks it or comes after the handler
' has already claimed it.
Imports System.Timers
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.GoableCollections

Namespace Triggers
''' <summary>
''' Represents the time difference between the point at which this goable is
''' activated and the time at which the subordinate Goable is activated.
''' </summary>
Public Class DelayTrigger
    Inherits BaseTrigger

#Region "Class Data"
    ''' <summary>
    ''' Set only while a delay is pending. DoTriggerGo creates it and DisposeTimer clears it under
    ''' _timerLock. DelayTimerElapsed uses it to recognise the live timer.
    ''' </summary>
    Private _delayTimer As Timer
    Private ReadOnly _timerLock As New Object()
    ''' <summary>
    ''' In milliseconds. The setter turns negative values into zero, so a delay of -50 behaves like
    ''' no delay.
    ''' </summary>
    Private _delayMs As Double = 0
#End Region

#Region "Constructors"
    Public Sub New(guid As Guid, executionStrategy As BaseTriggerExecutionStrategy)
        MyBase.New(guid, executionStrategy, New TriggerExecuteeCollection())
    End Sub

    Public Sub New(newExecutor As IGoable, newExecutee As IGoable)
        MyBase.New(newExecutor, newExecutee, New TriggerExecuteeCollection())
    End Sub

    Public Sub New(newExecutor As IGoable, newExecutee As IGoable, newStrategy As BaseTriggerExecutionStrategy)
        MyBase.New(newExecutor, newExecutee, newStrategy, New TriggerExecuteeCollection())
    End Sub

#End Region

#Region "Properties"
    Public Shadows ReadOnly Property Children As TriggerExecuteeCollection
        Get
            Return DirectCast(Executees, TriggerExecuteeCollection)
        End Get
    End Property

    Property DelayMs As Double
        Set(value As Double)

            ' Changes smaller than 0.001 ms are ignored and raise no notifications. For example,
            ' going from 500 to 500.0005 does nothing.
            If AreEqual(value, _delayMs, 0.001) Then
                Return
            End If
            If value < 0 Then
                value = 0
            End If
            ActivityLog.LogTrace(Me, $"Changing delay from {_delayMs} to {value}")
            _delayMs = value
            NotifyPropertyChanged(NameOf(DelayMs))
            ' TotalTime is computed from DelayMs, so its listeners and the StartTime and EndTime
            ' listeners are refreshed along with DelayMs.
            NotifyPropertyChanged(NameOf(StartTime))
            NotifyPropertyChanged(NameOf(EndTime))
            NotifyPropertyChanged(NameOf(TotalTime))
            RaiseTreeIsUpdatingEvent()
        End Set
        Get
            Return _delayMs
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return $"Delay Trigger ({Guid}) For {DelayMs}ms"
        End Get
    End Property

    Public Overrides Property TotalTime As Double
        Set(value As Double)
            'Do nothing, delay trigger time data is DelayMs
        End Set
        Get
            ' Converts milliseconds to seconds, so 1500 ms reports 1.5.
            Return DelayMs / 1000
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Sub Unload()
        DisposeTimer()
        MyBase.Unload()
    End Sub

    Public Overrides Sub SoftStop()
        DisposeTimer()
        MyBase.SoftStop()
    End Sub

    Public Overrides Sub EStopHappened()
        DisposeTimer()
        MyBase.EStopHappened()
    End Sub

    Public Overrides Sub CopyFrom(otherGoable As IGoable)
        ' DirectCast throws InvalidCastException when otherGoable is not a DelayTrigger.
        Dim otherDelayTrigger As DelayTrigger = DirectCast(otherGoable, DelayTrigger)
        DelayMs = otherDelayTrigger.DelayMs
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        ' The copy is built around a new SequenceStep and then has its Executor cleared, so it is
        ' returned with no executor whatever newExecutor holds.
        Dim newSequenceStep As New SequenceStep
        Dim duplicateExecutee As IGoable = Executee.Duplicate()
        Dim newDelayTrigger As New DelayTrigger(newSequenceStep, duplicateExecutee, New IndependentExecutionStrategy(duplicateExecutee))
        ' Links the duplicated executee back to the new trigger. The new strategy then loads that
        ' copy rather than the original.
        duplicateExecutee.Executor = newDelayTrigger
        newDelayTrigger.Executor = Nothing

        newDelayTrigger.CopyFrom(Me)
        newDelayTrigger.CopyBooleanTriggersFrom(Me)

        Return newDelayTrigger
    End Function
#End Region

#Region "Abstract Overrides"
    Public Overrides Sub DoTriggerGo()
        State.EndGo()

        ' A zero delay loads synchronously without creating a timer.
        If Doubles.IsZero(DelayMs) Then
            _triggerHappened = True
            _executionStrategy.DoLoad()
        Else
            ' A timer that is already pending keeps running, so calling this again does not
            ' restart the delay.
            If _delayTimer Is Nothing Then
                _delayTimer = New Timer(DelayMs)
                AddHandler _delayTimer.Elapsed, AddressOf DelayTimerElapsed
                ' AutoReset False makes the timer fire once per delay.
                _delayTimer.AutoReset = False
                _delayTimer.Start()
                ActivityLog.LogInfo(Me, $"Starting a delay of {DelayMs} for {Executee}")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raised on a thread-pool thread, so it can overlap with DisposeTimer called from another
    ''' thread.
    ''' </summary>
    Private Sub DelayTimerElapsed(sender As Object, e As ElapsedEventArgs)
        ' Only the current timer loads the step, and it is disposed before the load, so a stop
        ' that disposed it first wins. The load runs outside the lock.
        SyncLock _timerLock
            If _delayTimer Is Nothing OrElse sender IsNot _delayTimer Then
                Return
            End If
            DisposeTimer()
        End SyncLock
        _triggerHappened = True
        _executionStrategy.DoLoad()
    End Sub

    Protected Overrides Sub HandleExecutorStateChange()
        ' A faulted executor both ends the idle state and cancels the pending delay. An idle
        ' executor only ends the idle state and leaves any timer running.
        If Executor.State.IsFaulted Then
            State.EndIdle()
            DisposeTimer()
        End If
        If Executor.State.IsIdle Then
            State.EndIdle()
        End If
    End Sub
#End Region

#Region "Private Methods"
    Private Sub DisposeTimer()
        SyncLock _timerLock
            If _delayTimer IsNot Nothing Then
                ' An Elapsed event that is already queued can still arrive after this point. It is
                ' dropped by the Nothing and sender check in DelayTimerElapsed.
                RemoveHandler _delayTimer.Elapsed, AddressOf DelayTimerElapsed
                _delayTimer.Stop()
                _delayTimer.Dispose()
                _delayTimer = Nothing
            End If
        End SyncLock
    End Sub
#End Region

End Class
End Namespace
