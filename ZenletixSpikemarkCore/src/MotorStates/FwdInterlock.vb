' Faulted motor state for an activated forward interlock. It reacts to interlock changes and to
' leaving auto mode. Most manual commands first drop the motor to Idle and then replay the same
' call on the new state, so Idle decides how the request is handled.
Namespace MotorStates
Public Class FwdInterlock
    Inherits MotorState


    Public Sub New(motor As Motor)

        MyBase.New(motor)

    End Sub

    Public Overrides ReadOnly Property IsFaulted As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub BeginAutoMode()
        'Pass the request through, so we don't get stuck in this plugged in state.
        _motor.Connection.IssueRequestNow(MotorOpcodes.AUTO_MODE & ",1")
        KillAndDisableMotor()
    End Sub

    Public Overrides Sub EndAutoMode()
        ' Rechecks both interlocks, forward first, so ending auto mode with the forward interlock
        ' still active re-enters this state rather than going Idle.
        If _motor.Faults.FwdInterlock = Stagehand.SwitchState.Activated Then
            SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
        ElseIf _motor.Faults.RevInterlock = Stagehand.SwitchState.Activated Then
            SetMotorState(MotorState.MotorStateEnum.RevInterlock)
        Else
            SetMotorState(MotorState.MotorStateEnum.Idle)
        End If
    End Sub

    Public Overrides Sub FwdInterlockChanged()
        ' Goes straight to Idle once the forward interlock clears, without checking the other
        ' fault inputs.
        If _motor.Faults.FwdInterlock <> Stagehand.SwitchState.Activated Then
            SetMotorState(MotorState.MotorStateEnum.Idle)
        End If
    End Sub

    Public Overrides Sub BeginManualMode()
        ' After the switch, _motor.State refers to the new Idle state, so this call replays the
        ' request there and not on this state.
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginManualMode()
    End Sub

    ''' <summary>
    ''' Jog at constant velocity
    ''' </summary>
    ''' <param name="direction">"FRWD" or "RVRS"</param>
    ''' <param name="accel">(unused)</param>
    Public Overrides Sub BeginVelocityJog(direction As Integer, accel As Double)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginVelocityJog(direction, accel)
    End Sub

    Public Overrides Sub BeginLoadMovement(move As Movements.Movement)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginLoadMovement(move)
    End Sub

    Public Overrides Sub BeginMoveToPosition(newPosition As Double, Optional needsToSendAccel As Boolean = False)
        ' Unlike the other commands, this moves from here without changing state first; it always
        ' passes True as the second argument and does not use needsToSendAccel.
        StartMovingToPosition(newPosition, True)
    End Sub


    Public Overrides ReadOnly Property StateName As String
        Get
            Return "FwdInterlock"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Forward interlock fault abort"
    End Function

End Class
End Namespace
