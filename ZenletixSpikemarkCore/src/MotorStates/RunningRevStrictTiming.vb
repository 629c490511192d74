' Running state for a reverse move whose end is decided by time, not by reaching a target. When
' MovementTimeExpired fires, it stops the motor and then sorts out the outcome. Loading another
' movement during the run switches to the variant that keeps a second movement loaded. Limit and
' interlock changes are filtered by the sign of the measured speed.
Namespace MotorStates

Public Class RunningRevStrictTiming
    Inherits Running
    Sub New(ByVal motor As Motor)
        MyBase.New(motor)
    End Sub


    Public Overrides Sub EndLoadMovement()
        MyBase.EndLoadMovement()
        SetMotorState(MotorState.MotorStateEnum.RunningRevStrictTimingWithAnotherLoaded)
    End Sub


    Public Overrides Sub MovementTimeExpired()
        ' The motor is killed before the outcome is chosen. The checks run in order: reverse
        ' limit, then reverse interlock, then a position error, which needs all three flags set.
        ' The move is Complete only when none of these applies.
        KillAndDisableMotor()
        If (_motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
        ElseIf (_motor.Faults.RevInterlock = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.RevInterlock)
        ElseIf (_motor.DetailStatus.ExcessivePositionError And _motor.Position.AbortOnPositionError And _motor.DetailStatus.MotorOff) Then
            SetMotorState(MotorState.MotorStateEnum.PositionError)
        Else
            SetMotorState(MotorState.MotorStateEnum.Complete)
        End If
    End Sub


    Public Overrides Sub LimitSwitchesChanged()
        If (_motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
        End If
        ' Both checks run. If both switches are active while speed is positive, ForwardLimit is
        ' the last state set.
        If (_motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated AndAlso _motor.Speed.Value > 0) Then
            SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
        End If
    End Sub

    Public Overrides Sub FwdInterlockChanged()
        ' The forward interlock only matters while the speed is positive, that is, while the motor
        ' is actually moving forward.
        If (_motor.Faults.FwdInterlock = Stagehand.SwitchState.Activated AndAlso Not (_motor.Speed.Value <= 0)) Then
            SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
        End If

    End Sub


    Public Overrides ReadOnly Property StateName As String
        Get
            Return "RunningRevStrictTiming"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("Running {0} (rev timing)", _motor.CurrentMovement.Name)
    End Function


End Class

End Namespace
