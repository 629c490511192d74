' Reverse strict-timing run with another movement loaded to follow. When the timer expires with no
' limit, interlock or position error, it calls SetMotorToIdleAndReload rather than marking the
' move Complete. It ignores the expiry while a run command is started but not yet confirmed. Run
' and enable requests go to the shared helpers of the running base, and IsLoaded reports True.
Namespace MotorStates
Public Class RunningRevStrictTimingWithAnotherMovementLoaded
    Inherits RunningRevStrictTiming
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
        ' state fall back to the plain reverse strict-timing run, and PendingMovement and
        ' LoadedMovement are then both cleared.
        MyBase.BeginUnloadMovement(move)
        If (move Is _motor.LoadedMovement) Then
            SetMotorState(MotorState.MotorStateEnum.RunningRevStrictTiming)
            _motor.PendingMovement = Nothing
            _motor.LoadedMovement = Nothing
        End If
    End Sub


    Public Overrides Sub MovementTimeExpired()
        If Not _runCommandStartedButNotConfirmed Then
            ' The same ordered checks as the base run after the kill; only the final fault-free
            ' branch differs.
            KillAndDisableMotor()
            If (_motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated) Then
                SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
            ElseIf (_motor.Faults.RevInterlock = Stagehand.SwitchState.Activated) Then
                SetMotorState(MotorState.MotorStateEnum.RevInterlock)
            ElseIf (_motor.DetailStatus.ExcessivePositionError And _motor.Position.AbortOnPositionError And _motor.DetailStatus.MotorOff) Then
                SetMotorState(MotorState.MotorStateEnum.PositionError)
            Else
                SetMotorToIdleAndReload()
            End If
        End If
    End Sub

 

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "RunningRevStrictTimingWithAnotherMovementLoaded"
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Reads the names of CurrentMovement, LoadedMovement and PendingMovement, so all three
        ' must be set.
        Return String.Format("Running {0} (rev target) with {1} loaded, {2} pending.", _motor.CurrentMovement.Name, _motor.LoadedMovement.Name, _motor.PendingMovement.Name)
    End Function
End Class

End Namespace
