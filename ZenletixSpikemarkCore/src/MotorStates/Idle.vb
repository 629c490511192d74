' Idle state for a single motor, from which mode changes, jogs, movement loads and position moves
' begin. Most requests have two phases. A Begin call sends commands through the platform motion
' trait or the connection and leaves the state alone. The matching End call performs the switch,
' for example EndLoadMovement to MovementLoaded or EndGroupJog to GroupJogStopped. A load blocked
' by a limit switch or an interlock instead switches at once to that fault state.
Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates

    ''' <summary>
    ''' The idle state has no current action.  It's possible to enter or leave manual mode or
    ''' load an action from here (or the occasional jog).
    ''' </summary>
    Public Class Idle : Inherits MotorState

        ''' <summary>
        ''' Standard constructor.
        ''' </summary>
        ''' <param name="motor">The motor to which this state applies.</param>
        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

#Region "State Machine Information"

        ' Status info.
        Public Overrides ReadOnly Property IsIdle() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IsLoaded() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsRunning() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsComplete() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsFaulted() As Boolean
            Get
                Return False
            End Get
        End Property

#End Region

#Region "Outgoing State Transitions"

#Region "Operator Button Presses"

        Public Overrides Sub BeginAutoMode()
            ' Don't change to AutoIdle until the controller responds.
            Motor.Connection.IssueRequestNow(String.Format("{0},1", MotorOpcodes.AUTO_MODE))
        End Sub

        ''' <summary>
        ''' The axis is killed before control is switched to manual and is only re-enabled
        ''' afterwards. The state changes later, in EndManualMode.
        ''' </summary>
        Public Overrides Sub BeginManualMode()
            _motor.HardwareInfo.PlatformMotionTrait.KillAxis()
            _motor.HardwareInfo.PlatformMotionTrait.SwitchToManualControl()
            _motor.HardwareInfo.PlatformMotionTrait.EnableAxis()
        End Sub

#End Region

#Region "Manual Jogging"

        Public Overrides Sub EndManualMode()
            SetMotorState(MotorState.MotorStateEnum.PercentJogStopped)
        End Sub

        ''' <summary>
        ''' Any pending movement is discarded before the jog begins.
        ''' </summary>
        Public Overrides Sub BeginGroupJog(direction As Integer, accel As Double)
            _motor.PendingMovement = Nothing
            _motor.HardwareInfo.PlatformMotionTrait.BeginGroupJog(direction, accel)
        End Sub

        Public Overrides Sub BeginVelocityJog(direction As Integer, accel As Double)
            _motor.PendingMovement = Nothing
            _motor.HardwareInfo.PlatformMotionTrait.BeginVelocityJog(direction, accel)
        End Sub

        Public Overrides Sub EndGroupJog()
            SetMotorState(MotorState.MotorStateEnum.GroupJogStopped)
        End Sub

        ''' <summary>
        ''' Unlike EndGroupJog, this runs the trait's FinishInitingGroupJog before the state switch.
        ''' </summary>
        Public Overrides Sub EndVelocityJog()
            _motor.HardwareInfo.PlatformMotionTrait.FinishInitingGroupJog()
            SetMotorState(MotorState.MotorStateEnum.VelocityJogStopped)
        End Sub

#End Region

#Region "Load Movement"

        Public Overrides Sub BeginLoadMovement(move As Movement)

            ' Properly invalidate the position value before doing any comparisons.
            move.Position.InvalidateValue()

            'Check to see if overlimited
            Dim movingForward = move.Position.Value > _motor.Position.Value
            ' Equal positions give neither direction, so limit switches cannot block that load,
            ' while interlocks still can.
            Dim movingReverse = move.Position.Value < _motor.Position.Value

            ' Limit switches block only in the direction of travel, while either interlock blocks
            ' any load. For example, at position 10 with a target of 25 and the forward limit
            ' active, the motor goes to ForwardLimit and nothing is made pending.
            If movingForward And _motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated Then
                SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
            ElseIf movingReverse And _motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated Then
                SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
            ElseIf _motor.Faults.FwdInterlock = Stagehand.SwitchState.Activated Then
                SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
            ElseIf _motor.Faults.RevInterlock = Stagehand.SwitchState.Activated Then
                SetMotorState(MotorState.MotorStateEnum.RevInterlock)
            Else
                ' Only this branch sets PendingMovement. Position error is cleared before the
                ' trajectory, PID filter and position error are loaded, and the movement must be a
                ' MotorMovement for the CType.
                _motor.PendingMovement = move

                ' Get the movement to load.
                _motor.HardwareInfo.PlatformMotionTrait.ClearPositionError()
                _motor.HardwareInfo.PlatformMotionTrait.LoadTrajectory(CType(move, MotorMovement))
                _motor.HardwareInfo.PlatformMotionTrait.LoadPIDFilter()
                _motor.HardwareInfo.PlatformMotionTrait.LoadPositionError()
            End If

        End Sub

        Public Overrides Sub EndLoadMovement()
            ' Pending becomes both loaded and current, so this relies on a BeginLoadMovement that
            ' reached the load branch.
            _motor.LoadedMovement = _motor.PendingMovement
            _motor.CurrentMovement = _motor.PendingMovement
            SetMotorState(MotorState.MotorStateEnum.MovementLoaded)
        End Sub

#End Region

#Region "Position Movements"

        ''' <summary>
        ''' True is passed as the second argument of StartMovingToPosition whatever needsToSendAccel
        ''' holds.
        ''' </summary>
        Public Overrides Sub BeginMoveToPosition(newPosition As Double, Optional needsToSendAccel As Boolean = False)
            StartMovingToPosition(newPosition, True)
        End Sub


#End Region

#End Region

#Region "UI"

        Public Overrides ReadOnly Property StateName() As String
            Get
                Return "Idle"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Idle"
        End Function

#End Region

    End Class
End Namespace
