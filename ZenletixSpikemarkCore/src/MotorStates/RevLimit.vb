' Faulted state held while the reverse limit switch is active. It returns to Idle once
' LimitSwitchesChanged finds that the switch is no longer activated, or when EndAutoMode arrives.
' Manual mode, velocity jog and loading a movement go through Idle and are reissued on
' _motor.State. A move to position starts straight from this state.
Namespace MotorStates
Public Class RevLimit
    Inherits MotorState
    Sub New(ByVal motor As Motor)
        MyBase.New(motor)
    End Sub

    Public Overrides ReadOnly Property IsFaulted As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub BeginAutoMode()
        ' The auto mode request is sent at once and the motor is then killed and disabled; the
        ' move to Idle waits for EndAutoMode.
        _motor.Connection.IssueRequestNow(MotorOpcodes.AUTO_MODE & ",1")
        KillAndDisableMotor()
    End Sub

    Public Overrides Sub EndAutoMode()
        SetMotorState(MotorState.MotorStateEnum.Idle)
    End Sub


    Public Overrides Sub LimitSwitchesChanged()
        If (Not _motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.Idle)
        End If
    End Sub


    Public Overrides Sub BeginManualMode()
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginManualMode()
    End Sub

    Public Overrides Sub BeginVelocityJog(ByVal direction As Integer, ByVal accel As Double)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginVelocityJog(direction, accel)
    End Sub

    Public Overrides Sub BeginLoadMovement(ByVal move As Movements.Movement)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginLoadMovement(move)
    End Sub

    Public Overrides Sub BeginMoveToPosition(ByVal newPosition As Double, Optional ByVal needsToSendAccel As Boolean = False)
        ' True is passed whatever needsToSendAccel the caller gave.
        StartMovingToPosition(newPosition, True)
    End Sub
    Public Overrides ReadOnly Property StateName As String
        Get
            Return "RevLimit"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "Reverse limit Abort"
    End Function

End Class

End Namespace
