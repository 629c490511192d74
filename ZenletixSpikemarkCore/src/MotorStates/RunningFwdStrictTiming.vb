' Running state for a forward move whose end is decided by time, not by reaching a target. When
' MovementTimeExpired fires, it stops the motor and then sorts out the outcome. Loading another
' movement during the run switches to the variant that keeps a second movement loaded. Limit and
' interlock changes are filtered by the sign of the measured speed.
Namespace MotorStates

Public Class RunningFwdStrictTiming
    Inherits Running
    Sub New(ByVal motor As Motor)
        MyBase.New(motor)
    End Sub
    Public Overrides Sub EndLoadMovement()
        MyBase.EndLoadMovement()
        SetMotorState(MotorState.MotorStateEnum.RunningFwdStrictTimingWithAnotherLoaded)
    End Sub


    Public Overrides Sub MovementTimeExpired()
        ' The motor is killed before the outcome is chosen. The checks run in order: forward
        ' limit, then forward interlock, then a position error, which needs all three flags set.
        ' The move is Complete only when none of these applies.
        KillAndDisableMotor()
        If (_motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
        ElseIf (_motor.Faults.FwdInterlock = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
        ElseIf (_motor.DetailStatus.ExcessivePositionError And _motor.Position.AbortOnPositionError And _motor.DetailStatus.MotorOff) Then
            SetMotorState(MotorState.MotorStateEnum.PositionError)
        Else
            SetMotorState(MotorState.MotorStateEnum.Complete)
        End If
    End Sub



    Public Overrides Sub LimitSwitchesChanged()
        If (_motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
        End If

        ' Both checks run. If both switches are active while speed is negative, ReverseLimit is
        ' the last state set.
        If (_motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated AndAlso _motor.Speed.Value < 0) Then
            SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
        End If
    End Sub


    Public Overrides Sub RevInterlockChanged()
        ' The reverse interlock only matters while the speed is negative, that is, while the motor
        ' is actually moving backward.
        If (_motor.Faults.RevInterlock = Stagehand.SwitchState.Activated AndAlso Not (_motor.Speed.Value >= 0)) Then
            SetMotorState(MotorState.MotorStateEnum.RevInterlock)
        End If
    End Sub


    Public Overrides ReadOnly Property StateName As String
        Get
            Return "RunningFwdStrictTiming"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("Running {0} (fwd timing)", _motor.CurrentMovement.Name)
    End Function
  
End Class

End Namespace
