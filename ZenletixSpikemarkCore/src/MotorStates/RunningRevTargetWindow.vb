' Running state for a reverse move that ends when the position comes within tolerance of the
' target. On each update, PositionChanged checks for arrival. On arrival it either kills the motor
' into a fault state, if the reverse limit or interlock is active, or ends motion and marks the
' move Complete. The timer here only acts on a position error that the platform reports.
Namespace MotorStates
Public Class RunningRevTargetWindow
    Inherits Running
    Sub New(ByVal motor As Motor)
        MyBase.New(motor)
    End Sub


    Public Overrides Sub EndLoadMovement()
        MyBase.EndLoadMovement()
        SetMotorState(MotorState.MotorStateEnum.RunningRevTargetToleranceWithAnotherLoaded)
    End Sub


    Public Overrides Sub MovementTimeExpired()

        ' Without a reported position error, expiry changes nothing, and the move keeps running
        ' until PositionChanged sees the target.
        If (_motor.HardwareInfo.PlatformMotionTrait.IsPositionError) Then
            KillAndDisableMotor()
            SetMotorState(MotorState.MotorStateEnum.PositionError)
        End If
    End Sub

    Public Overrides Sub PositionChanged()
        ' Example: target 20, tolerance 0.5 and position 20.3 give 0.3, which counts as arrived; a
        ' position of 20.8 gives 0.8 and keeps waiting.
        If (Math.Abs(_motor.Position.Value - _motor.CurrentMovement.Position.Value) <= _motor.Position.Tolerance) Then
            If _motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated Then
                KillAndDisableMotor()
                SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
            ElseIf _motor.Faults.RevInterlock = Stagehand.SwitchState.Activated Then
                KillAndDisableMotor()
                SetMotorState(MotorState.MotorStateEnum.RevInterlock)
            Else
                EndMotion()
                SetMotorState(MotorState.MotorStateEnum.Complete)
            End If
        End If
    End Sub


    Public Overrides Sub LimitSwitchesChanged()
        If (_motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
        End If

        If (_motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated AndAlso _motor.Speed.Value > 0) Then
            SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
        End If
    End Sub

    Public Overrides Sub FwdInterlockChanged()
        If (_motor.Faults.FwdInterlock = Stagehand.SwitchState.Activated AndAlso Not (_motor.Speed.Value <= 0)) Then
            SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
        End If

    End Sub


    Public Overrides ReadOnly Property StateName As String
        Get
            Return "RunningRevTargetWindow"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return String.Format("Running {0} (rev target)", _motor.CurrentMovement.Name)
    End Function
End Class

End Namespace
