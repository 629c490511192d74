' Forward target-window run with another movement loaded to follow it. It inherits the limit,
' interlock and timer handling of the plain forward run and reports IsLoaded. Run and enable
' requests go to the shared helpers of the running base. On a fault-free arrival it ends motion
' and calls SetMotorToIdleAndReload, rather than marking the move Complete.
Namespace MotorStates

Public Class RunningFwdTargetWithAnotherMovementLoaded
    Inherits RunningFwdTargetWindow
    Sub New(ByVal motor As Motor)
        MyBase.New(motor)
    End Sub

    Public Overrides ReadOnly Property IsLoaded As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub BeginRunMovement()
        OnBeginRunMovement()
    End Sub
   
    Public Overrides Sub BeginEnable()
        PrepToRunMove()
    End Sub

    Public Overrides Sub EndRunMovement()
        OnEndRunMovement()
    End Sub

    Public Overrides Sub BeginUnloadMovement(ByVal move As Movements.Movement)
        ' The base handling runs first. Only when the unloaded movement is the loaded one does the
        ' state fall back to the plain forward run, and PendingMovement and LoadedMovement are
        ' then both cleared.
        MyBase.BeginUnloadMovement(move)

        If (move Is _motor.LoadedMovement) Then
            SetMotorState(MotorState.MotorStateEnum.RunningFwdTargetTolerance)
            _motor.PendingMovement = Nothing
            _motor.LoadedMovement = Nothing
        End If
    End Sub


    Public Overrides Sub PositionChanged()
        ' While a run command has been started but not yet confirmed, arrival checks are skipped.
        If Not _runCommandStartedButNotConfirmed Then
            If (Math.Abs(_motor.Position.Value - _motor.CurrentMovement.Position.Value) <= _motor.Position.Tolerance) Then
                If _motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated Then
                    KillAndDisableMotor()
                    SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
                ElseIf _motor.Faults.FwdInterlock = Stagehand.SwitchState.Activated Then
                    KillAndDisableMotor()
                    SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
                Else
                    EndMotion()
                    SetMotorToIdleAndReload()
                End If
            End If

        End If
    End Sub


    Public Overrides ReadOnly Property StateName As String
        Get
            Return "RunningFwdTargetWithAnotherMovementLoaded"
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Reads the names of CurrentMovement, LoadedMovement and PendingMovement, so all three
        ' must be set.
        Return String.Format("Running {0} (fwd target) with {1} loaded, {2} pending.", _motor.CurrentMovement.Name, _motor.LoadedMovement.Name, _motor.PendingMovement.Name)
    End Function

End Class

End Namespace
