' Running state for a forward move that ends when the position comes within tolerance of the
' target. On each update, PositionChanged checks for arrival. On arrival it either kills the motor
' into a fault state, if the forward limit or interlock is active, or ends motion and marks the
' move Complete. The timer here only acts on a position error that the platform reports.
Namespace MotorStates

Public Class RunningFwdTargetWindow
    Inherits Running
    Sub New(ByVal motor As Motor)
        MyBase.New(motor)
    End Sub


    Public Overrides Sub EndLoadMovement()
        MyBase.EndLoadMovement()
        SetMotorState(MotorState.MotorStateEnum.RunningFwdTargetToleranceWithAnotherLoaded)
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


        ' Example: target 100, tolerance 0.5 and position 99.6 give 0.4, which counts as arrived;
        ' a position of 99.4 gives 0.6 and keeps waiting.
        If (Math.Abs(_motor.Position.Value - _motor.CurrentMovement.Position.Value) <= _motor.Position.Tolerance) Then

            If _motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated Then
                KillAndDisableMotor()
                SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
            ElseIf _motor.Faults.FwdInterlock = Stagehand.SwitchState.Activated Then
                KillAndDisableMotor()
                SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
            Else
                EndMotion()
                SetMotorState(MotorState.MotorStateEnum.Complete)
            End If
        End If

    End Sub

    Public Overrides Sub LimitSwitchesChanged()
        If (_motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
        End If

        If (_motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated AndAlso _motor.Speed.Value < 0) Then
            SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
        End If
    End Sub

    Public Overrides Sub RevInterlockChanged()
        If (_motor.Faults.RevInterlock = Stagehand.SwitchState.Activated AndAlso Not (_motor.Speed.Value >= 0)) Then
            SetMotorState(MotorState.MotorStateEnum.RevInterlock)
        End If

    End Sub


    Public Overrides ReadOnly Property StateName As String
        Get
            Return "RunningFwdTargetWindow"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return String.Format("Running {0} (fwd target)", _motor.CurrentMovement.Name)
    End Function

End Class

End Namespace
