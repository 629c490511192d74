' Loads the executee once a motor reaches a watched position while it is running toward it.
' Setting Motor subscribes one handler to both the motor's PropertyChanged and its Position
' object's PropertyChanged. HandleMotorPropertyChanged acts only on changes named "Value" while
' the trigger is running. It compares the new position with WatchPosition according to whether the
' motor reports running forward or in reverse. Load clears _didLoad so each load cycle can fire
' once. Go with no motor completes at once; otherwise it records the starting position.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.GoableCollections

Namespace Triggers
''' <summary>
''' Controls the execution of a motor at it's desired position. 
''' The trigger waits until the position has been reached and then 
''' performs the goable execution.
''' </summary>
Public Class PositionTrigger
    Inherits BaseTrigger

#Region "Class Data"
    Private _cachedPosition As Double
    ''' <summary>
    ''' Keeps DoLoad to a single call per load cycle even though later position updates keep
    ''' _triggerHappened True. Load resets it.
    ''' </summary>
    Private _didLoad As Boolean = False
    Private _motor As Motor
    Private _watchPosition As Double
#End Region

#Region "Constructors"
    Public Sub New(guid As Guid, executionStrategy As BaseTriggerExecutionStrategy)
        MyBase.New(guid, executionStrategy, New TriggerExecuteeCollection())
    End Sub

    Public Sub New(motor As Motor, newExecutor As IGoable, newExecutee As IGoable)
        MyBase.New(newExecutor, newExecutee, New TriggerExecuteeCollection())
        Me.Motor = motor
    End Sub

    Public Sub New(motor As Motor, newExecutor As IGoable, newExecutee As IGoable, newStrategy As BaseTriggerExecutionStrategy)
        MyBase.New(newExecutor, newExecutee, newStrategy, New TriggerExecuteeCollection())
        Me.Motor = motor
    End Sub
#End Region

#Region "Properties"
    Public Shadows ReadOnly Property Children As TriggerExecuteeCollection
        Get
            Return DirectCast(Executees, TriggerExecuteeCollection)
        End Get
    End Property

    Property Motor As Motor
        Set(value As Motor)
            If _motor IsNot value Then
                If _motor IsNot Nothing Then
                    RemoveHandler _motor.PropertyChanged, AddressOf HandleMotorPropertyChanged
                    ' Both subscriptions made in the branch below are removed from the old motor,
                    ' so it stops driving this trigger.
                    RemoveHandler _motor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
                End If
                _motor = value
                If _motor IsNot Nothing Then
                    AddHandler _motor.PropertyChanged, AddressOf HandleMotorPropertyChanged
                    ' Both sources feed the same handler. Any change named "Value" from either
                    ' source is treated as a position update, and the handler then reads
                    ' _motor.Position.Value.
                    AddHandler _motor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
                End If
                IsDirty = True
                NotifyPropertyChanged(NameOf(Motor))
                RaiseTreeIsUpdatingEvent()
            End If
        End Set
        Get
            Return _motor
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            If Motor Is Nothing Then
                Return "Position Trigger"
            Else
                Return String.Format("{0} Position Trigger ({1})", _motor, Guid)
            End If
        End Get
    End Property

    Property WatchPosition As Double
        Set(value As Double)
            ' Changes smaller than 0.001 are ignored and raise no notifications.
            If AreEqual(_watchPosition, value,0.001) Then
                Return
            End If
            _watchPosition = value
            IsDirty = True
            NotifyPropertyChanged(NameOf(WatchPosition))
            RaiseTreeIsUpdatingEvent()
        End Set
        Get
            Return _watchPosition
        End Get
    End Property

    Public Overrides Property TotalTime As Double
        Set(value As Double)
            'Do Nothing
        End Set
        Get
            ' Always reports zero, and the setter discards any value.
            Return 0
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Sub Load()
        ' Cleared before the base load so that a trigger reloaded after firing can fire again.
        _didLoad = False
        MyBase.Load()
    End Sub

    Public Overrides Sub Go()
        MyBase.Go()
        If Motor Is Nothing Then
            ActivityLog.LogInfo("Position Trigger", "No motor set")
            ' Without a motor there is nothing to watch, so the trigger completes at once.
            State.EndComplete()
            Return
        End If
        ' Records the motor position at the moment of Go.
        _cachedPosition = _motor.Position.Value
    End Sub

    Public Overrides Sub CopyFrom(otherGoable As IGoable)
        Dim otherPositionTrigger = TryCast(otherGoable, PositionTrigger)
        If otherPositionTrigger Is Nothing Then
            Return
        End If
        ' Goes through the setters, so the handlers are moved onto the copied motor and
        ' notifications are raised.
        Motor = otherPositionTrigger.Motor
        WatchPosition = otherPositionTrigger.WatchPosition
    End Sub

    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim duplicateExectuee As IGoable = Executee.Duplicate()
        ' The duplicate watches the same Motor instance. Its strategy is bound to the duplicated
        ' executee.
        Return New PositionTrigger(Motor, newExecutor, duplicateExectuee, New IndependentExecutionStrategy(duplicateExectuee)) With {
            .WatchPosition = WatchPosition
        }
    End Function

    Public Overrides Function ShouldBeRemovedByStagehand(stagehand As Stagehand) As Boolean
        If Motor Is Nothing Then
            Return False
        End If
        ' True only when the given stagehand is this trigger's Motor instance.
        Return Motor Is stagehand
    End Function
#End Region

#Region "Private Methods"
    Private ReadOnly Property IsMovingForward As Boolean
        Get
            Return _motor.Position.Value > _cachedPosition
        End Get
    End Property

    Private ReadOnly Property IsMovingReverse As Boolean
        Get
            Return _motor.Position.Value < _cachedPosition
        End Get
    End Property

    Private Sub HandleMotorPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If State.IsRunning Then

            If e.PropertyName = "Value" Then
                Dim newPosition As Double = _motor.Position.Value
                Dim direction As String = ""
                ' Direction decides which side counts as reached. With WatchPosition 100 while
                ' running forward, 99.5 does nothing and 100.2 fires. In reverse, any value of 100
                ' or below fires. A forward motor already at 120 fires on its first update. With
                ' neither direction reported, nothing fires.
                If _motor.IsRunningForward AndAlso newPosition >= _watchPosition Then
                    _triggerHappened = True
                    direction = "forward"
                ElseIf _motor.IsRunningReverse AndAlso newPosition <= _watchPosition Then
                    _triggerHappened = True
                    direction = "reverse"
                End If
                ' All three flags must allow it. The load happens once and is logged with the
                ' position and direction that caused it.
                If _triggerHappened And Not _executedGoable And Not _didLoad Then
                    _didLoad = True
                    _executionStrategy.DoLoad()
                    ActivityLog.LogInfo(Me, $"Triggered at position {newPosition} while watching for {_watchPosition } in the {direction} direction")
                End If
            End If
        End If
    End Sub

    Protected Overrides Function RecursivePreviousNodeSearchCriteriaMatch(other As BaseGoable) As Boolean
        Dim otherPositionTrigger As PositionTrigger = TryCast(other, PositionTrigger)
        If otherPositionTrigger Is Nothing Then
            Return False
        End If
        ' Two position triggers match when they watch the same motor instance, whatever positions
        ' they watch.
        Return otherPositionTrigger.Motor Is _motor
    End Function
#End Region

End Class
End Namespace
