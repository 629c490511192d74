Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates
    ''' <summary>
    ''' State after a movement ends. It is not idle, running or faulted. Loads are checked against
    ''' limits and interlocks, and jog and manual requests are replayed from Idle.
    ''' </summary>
    Public Class Complete
        Inherits MotorState

        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

        Public Overrides ReadOnly Property IsIdle As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsLoaded As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsRunning As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsComplete As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IsFaulted As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Fixes a bug where a user got a spurious error when pressing the space bar too fast to send 2 move commands.
        ''' Now we ignore any additional move commands.
        ''' </summary>
        ''' <remarks>
        ''' There was a hole in our logic here.  If SoftStopping was cleared and we command another spurious move after
        ''' we should ignore it since the motor has already moving to "complete".
        ''' Another time the mouse was removed and we got 2 forward movement commands for different movements
        ''' before the ack got back.
        ''' </remarks>
        Public Overrides Sub BeginLoadMovement(move As Movement)
            move.Position.InvalidateValue()

            ' For a target equal to the present position, both flags are False. Neither limit
            ' blocks it, but the interlocks are still checked.
            Dim forward As Boolean = move.Position.Value > Me._motor.Position.Value
            Dim reverse As Boolean = move.Position.Value < Me._motor.Position.Value

            If forward And Me._motor.Faults.FwdLimitSwitch = SwitchState.Activated Then
                SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
            ElseIf reverse And Me._motor.Faults.RevLimitSwitch = SwitchState.Activated Then
                SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
            ElseIf Me._motor.Faults.FwdInterlock = SwitchState.Activated Then
                SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
            ElseIf Me._motor.Faults.RevInterlock = SwitchState.Activated Then
                SetMotorState(MotorState.MotorStateEnum.RevInterlock)
            Else
                ' PendingMovement is set only when nothing blocks the load, so a blocked load
                ' leaves the earlier move in place.
                Me._motor.PendingMovement = move
                ' The position error is cleared before the trajectory is loaded. The filter and
                ' position error settings are loaded after it.
                Me._motor.HardwareInfo.PlatformMotionTrait.ClearPositionError()
                Me._motor.HardwareInfo.PlatformMotionTrait.LoadTrajectory(move)
                Me._motor.HardwareInfo.PlatformMotionTrait.LoadPIDFilter()  'buggy in 7700, so in cached motor set it to zero for now
                Me._motor.HardwareInfo.PlatformMotionTrait.LoadPositionError()
            End If
        End Sub

        Public Overrides Sub EndLoadMovement()
            ' LoadedMovement and CurrentMovement both become the pending move before entering
            ' MovementLoaded.
            Me._motor.LoadedMovement = Me._motor.PendingMovement
            Me._motor.CurrentMovement = Me._motor.PendingMovement
            SetMotorState(MotorState.MotorStateEnum.MovementLoaded)
        End Sub

        Public Overrides Sub BeginManualMode()
            SetMotorState(MotorState.MotorStateEnum.Idle)
            Me._motor.State.BeginManualMode()
        End Sub

        Public Overrides Sub BeginGroupJog(direction As Integer, accel As Double)
            SetMotorState(MotorState.MotorStateEnum.Idle)
            Me._motor.State.BeginGroupJog(direction, accel)
        End Sub

        Public Overrides Sub BeginVelocityJog(direction As Integer, accel As Double)
            SetMotorState(MotorState.MotorStateEnum.Idle)
            Me._motor.State.BeginVelocityJog(direction, accel)
        End Sub

        Public Overrides Sub BeginMoveToPosition(newPosition As Double, Optional needsToSendAccel As Boolean = False)
            ' Passes False where the fault states pass True.
            StartMovingToPosition(newPosition, False)
        End Sub

        Public Overrides Sub PositionReset()
            SetMotorState(MotorState.MotorStateEnum.Idle)
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(Complete)
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Falls back to fixed text when there is no current movement.
            Return If(Not Me._motor.CurrentMovement Is Nothing, ($"Complete : {Me._motor.CurrentMovement.Name}"), "Complete unnamed movement.")
        End Function
    End Class
End Namespace
