' Faulted state entered at the forward limit. It returns to Idle when the switch clears or auto
' mode ends. For manual mode, velocity jogs and movement loads it first moves to Idle and replays
' the request there, so Idle's handler decides what happens.
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates
    Public Class FwdLimit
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
            ' The auto-mode request is sent at once, before the motor is killed and disabled.
            Me._motor.Connection.IssueRequestNow(MotorOpcodes.AUTO_MODE + ",1")
            MyBase.KillAndDisableMotor()
        End Sub

        Public Overrides Sub EndAutoMode()
            ' Goes to Idle without checking the limit switch again.
            MyBase.SetMotorState(MotorState.MotorStateEnum.Idle)
        End Sub

        Public Overrides Sub LimitSwitchesChanged()
            ' Any switch value other than Activated counts as released.
            If Not Me._motor.Faults.FwdLimitSwitch = SwitchState.Activated Then
                MyBase.SetMotorState(MotorState.MotorStateEnum.Idle)
            End If
        End Sub

        Public Overrides Sub BeginManualMode()
            MyBase.SetMotorState(MotorState.MotorStateEnum.Idle)
            Me._motor.State.BeginManualMode()
        End Sub


        Public Overrides Sub BeginLoadMovement(move As Movements.Movement)
            ' After this switch _motor.State is the Idle state, so the next line hands the same
            ' movement to Idle's handler rather than to this one.
            MyBase.SetMotorState(MotorState.MotorStateEnum.Idle)
            Me._motor.State.BeginLoadMovement(move)
        End Sub


        Public Overrides Sub BeginVelocityJog(direction As Integer, accel As Double)
            MyBase.SetMotorState(MotorState.MotorStateEnum.Idle)
            Me._motor.State.BeginVelocityJog(direction, accel)
        End Sub


        Public Overrides Sub BeginMoveToPosition(newPosition As Double, Optional needsToSendAccel As Boolean = False)
            ' True is passed here, where Complete passes False for the same call.
            MyBase.StartMovingToPosition(newPosition, True)
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(FwdLimit)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Forward limit abort"
        End Function
    End Class
End Namespace
