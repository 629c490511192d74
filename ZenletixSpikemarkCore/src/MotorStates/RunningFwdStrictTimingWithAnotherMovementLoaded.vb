' Forward strict-timing run with a second movement already loaded. Starting or enabling reuses the
' inherited run preparation, and the end of the run goes through the inherited end-of-run
' handling. A timeout either picks a fault state or goes Idle and reloads. Unloading the queued
' movement drops the motor back to plain RunningFwdStrictTiming.
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates
    Public Class RunningFwdStrictTimingWithAnotherMovementLoaded
        Inherits RunningFwdStrictTiming


        Public Sub New(motor As Motor)
            MyBase.New(motor)
        End Sub

        Public Overrides ReadOnly Property IsLoaded As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub BeginRunMovement()
            MyBase.OnBeginRunMovement()
        End Sub

        Public Overrides Sub BeginEnable()
            ' Enabling only runs PrepToRunMove, which clears position error, loads the filter and
            ' position error and sets the unconfirmed-run flag. It does not enable the axis or
            ' start motion.
            MyBase.PrepToRunMove()
        End Sub

        Public Overrides Sub EndRunMovement()
            MyBase.OnEndRunMovement()
        End Sub


        Public Overrides Sub MovementTimeExpired()
            'ignore_timeout until move command has been acknowledged
            If Not Me._runCommandStartedButNotConfirmed Then
                ' The timeout is ignored while PrepToRunMove's unconfirmed-run flag is set.
                ' Otherwise the motor is killed first and the first match wins: forward limit,
                ' then forward interlock, then a position error that needs all three flags true.
                ' With none, SetMotorToIdleAndReload goes Idle and reloads the pending movement if
                ' it differs from the loaded one, otherwise the loaded one.
                MyBase.KillAndDisableMotor()
                If Me._motor.Faults.FwdLimitSwitch = SwitchState.Activated Then
                    MyBase.SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
                ElseIf Me._motor.Faults.FwdInterlock = SwitchState.Activated Then
                    MyBase.SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
                ElseIf (Me._motor.DetailStatus.ExcessivePositionError And Me._motor.Position.AbortOnPositionError And Me._motor.DetailStatus.MotorOff) Then
                    MyBase.SetMotorState(MotorState.MotorStateEnum.PositionError)
                Else
                    MyBase.SetMotorToIdleAndReload()
                End If
            End If
        End Sub

        Public Overrides Sub BeginUnloadMovement(move As Movements.Movement)
            MyBase.BeginUnloadMovement(move)
            If move Is Me._motor.LoadedMovement Then
                ' The state changes before both queued references are cleared. Unloading any other
                ' movement leaves this state in place.
                MyBase.SetMotorState(MotorState.MotorStateEnum.RunningFwdStrictTiming)
                Me._motor.PendingMovement = Nothing
                Me._motor.LoadedMovement = Nothing
            End If
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return NameOf(RunningFwdStrictTimingWithAnotherMovementLoaded)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"Running {Me._motor.CurrentMovement.Name} (fwd timing) with {Me._motor.LoadedMovement.Name} loaded, {Me._motor.PendingMovement.Name} pending."
        End Function
    End Class
End Namespace
