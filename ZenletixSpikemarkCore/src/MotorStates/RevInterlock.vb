' Faulted state for an active reverse interlock. It returns to Idle when the interlock releases.
' At the end of auto mode it picks between the two interlock states and Idle. Manual mode,
' velocity jogs and movement loads are replayed on Idle after leaving this state.
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates
    Public Class RevInterlock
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
            ' The forward interlock is checked first. A still-active reverse interlock re-enters
            ' this state, and the motor goes Idle only when both are clear.
            If Me._motor.Faults.FwdInterlock = SwitchState.Activated Then
                MyBase.SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
            ElseIf Me._motor.Faults.RevInterlock = SwitchState.Activated Then
                MyBase.SetMotorState(MotorState.MotorStateEnum.RevInterlock)
            Else
                MyBase.SetMotorState(MotorState.MotorStateEnum.Idle)
            End If
        End Sub

        Public Overrides Sub RevInterlockChanged()
            ' Only the reverse interlock is checked here, so Idle is entered even if the forward
            ' interlock is still active.
            If Not Me._motor.Faults.RevInterlock = SwitchState.Activated Then
                MyBase.SetMotorState(MotorState.MotorStateEnum.Idle)
            End If
        End Sub

        Public Overrides Sub BeginManualMode()
            MyBase.SetMotorState(MotorState.MotorStateEnum.Idle)
            Me._motor.State.BeginManualMode()
        End Sub


        Public Overrides Sub BeginVelocityJog(direction As Integer, accel As Double)
            ' After this switch _motor.State is the Idle state, so the jog request is decided by
            ' Idle's handler.
            MyBase.SetMotorState(MotorState.MotorStateEnum.Idle)
            Me._motor.State.BeginVelocityJog(direction, accel)
        End Sub


        Public Overrides Sub BeginLoadMovement(move As Movements.Movement)
            MyBase.SetMotorState(MotorState.MotorStateEnum.Idle)
            Me._motor.State.BeginLoadMovement(move)
        End Sub

        Public Overrides Sub BeginMoveToPosition(newPosition As Double, Optional needsToSendAccel As Boolean = False)
            ' True is passed here, as in FwdLimit, where Complete passes False.
            MyBase.StartMovingToPosition(newPosition, True)
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(RevInterlock)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Reverse interlock fault abort"
        End Function
    End Class
End Namespace
