Namespace MotorStates
Partial Public MustInherit Class MotorState
    Implements IStateFaults, IStatePosition, IStateLoadCell, IStateSpeed

    Protected _motor As Motor

    Public MustOverride ReadOnly Property StateName As String

    Public Sub New(motor As Motor)
        _motor = motor
    End Sub

    Public ReadOnly Property Motor As Motor
        Get
            Return _motor
        End Get
    End Property

    ''' <summary>
    ''' Returns the same motor as the Motor property, typed as Stagehand; one property serves both
    ''' the position and fault interfaces.
    ''' </summary>
    Public ReadOnly Property Stagehand As Stagehand Implements IStatePosition.Stagehand, IStateFaults.Stagehand
        Get
            Return _motor
        End Get
    End Property

    ''' <summary>
    ''' Each status flag below is False in this base class, so a derived state reports a category
    ''' only by overriding that flag, and may override more than one.
    ''' </summary>
    Public Overridable ReadOnly Property IsIdle As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property IsLoaded As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property IsRunning As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property IsComplete As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property IsFaulted As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property IsInactive As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Lists every state a motor can be placed in; a state moves the motor with SetMotorState, as
    ''' SoftStopped does when it switches to Idle before passing on a load or manual-mode request.
    ''' </summary>
    Public Enum MotorStateEnum
        Disconnected
        Idle
        Complete
        ''' <summary>
        ''' Jog states come in Stopped, Forward and Reverse sets, the same three kinds of state that
        ''' a manual motion trait reports.
        ''' </summary>
        PercentJogStopped
        PercentJogForward
        PercentJogReverse
        ForwardLimit
        ReverseLimit
        MovementLoaded
        RunningFwdStrictTiming
        RunningFwdStrictTimingWithAnotherLoaded
        RunningRevStrictTiming
        RunningRevStrictTimingWithAnotherLoaded
        RunningFwdTargetTolerance
        RunningFwdTargetToleranceWithAnotherLoaded
        RunningRevTargetTolerance
        RunningRevTargetToleranceWithAnotherLoaded
        PositionError
        GroupError
        SoftStopping
        EStop
        Inactive
        UltimateLimit
        DriveFault
        BrakeFault
        MoveToPositionFwd
        MoveToPositionRev
        XGroove
        Overweight
        Underweight
        LoadCellMismatch
        FwdInterlock
        RevInterlock
        AllStopInterlock
        ExternalFault
        ''' <summary>
        ''' A velocity-jog trait would return these three from StoppedState, ForwardState and
        ''' ReverseState.
        ''' </summary>
        VelocityJogStopped
        VelocityJogForward
        VelocityJogReverse
        GroupJogStopped
        GroupJogForward
        GroupJogReverse
        EncoderError
        StagehandBusyFault
        SpeedLimitedZoneAbort
        SpeedLimitedZoneMismatch
    End Enum

End Class
End Namespace
