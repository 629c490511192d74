' Handles the motor while a movement is loaded but not yet running. Many requests are passed on by
' dropping to Idle and then calling the same request on _motor.State, so the state that is current
' after the switch carries them out. A run takes two steps: BeginRunMovement enables the axis and
' starts motion, then EndRunMovement makes the loaded movement current and picks a forward or
' reverse running state by comparing the target with the position.
Namespace MotorStates
Public Class MovementLoaded
    Inherits MotorState
    Sub New(ByVal motor As Motor)
        MyBase.New(motor)
    End Sub

    ''' <summary>
    ''' Going to Idle first and then calling through _motor.State hands manual mode to whatever
    ''' state the switch produced.
    ''' </summary>
    Public Overrides Sub BeginManualMode()
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginManualMode()
    End Sub

    Public Overrides ReadOnly Property IsIdle As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsLoaded As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsRunning As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsComplete As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsFaulted As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' No motion is under way, so a limit switch only counts on the side the move will head toward.
    ''' Example: position 50 and target 80 set hitFwdLimit, so an active forward switch leads to
    ''' ForwardLimit while an active reverse switch is ignored.
    ''' </summary>
    Public Overrides Sub LimitSwitchesChanged()
        Dim hitFwdLimit As Boolean = _motor.CurrentMovement.Position.Value > _motor.Position.Value
        Dim hitRevLimit As Boolean = _motor.CurrentMovement.Position.Value < _motor.Position.Value
        If (hitFwdLimit And _motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
        ElseIf (hitRevLimit And _motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
        End If
    End Sub

    Public Overrides Sub FwdInterlockChanged()
        Dim goingFwd As Boolean = _motor.CurrentMovement.Position.Value < _motor.Position.Value
        If (Not goingFwd) Then
            MyBase.FwdInterlockChanged()
        End If
    End Sub

    Public Overrides Sub RevInterlockChanged()
        Dim goingRev As Boolean = _motor.CurrentMovement.Position.Value > _motor.Position.Value
        If (Not goingRev) Then
            MyBase.RevInterlockChanged()
        End If
    End Sub

    Public Overrides Sub BeginUnloadMovement(ByVal move As Movements.Movement)
        ' The movement is compared by reference, so unloading any other movement leaves the state
        ' untouched. LoadedMovement and CurrentMovement are both cleared before the return to
        ' Idle.
        If (_motor.LoadedMovement Is move) Then
            _motor.LoadedMovement = Nothing
            _motor.CurrentMovement = Nothing
            SetMotorState(MotorState.MotorStateEnum.Idle)
        End If
    End Sub


    Public Overrides Sub BeginLoadMovement(ByVal move As Movements.Movement)
        'unload movement doesn't automatically move on to loaded state ...that puts a confusing movement in the display
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginLoadMovement(move)
    End Sub


    ''' <summary>
    ''' First half of starting a run; the switch into a running state waits for EndRunMovement.
    ''' </summary>
    Public Overrides Sub BeginRunMovement()
        _motor.HardwareInfo.PlatformMotionTrait.EnableAxis()
        _motor.HardwareInfo.PlatformMotionTrait.StartMotion()
    End Sub


    Public Overrides Sub BeginEnable()
        _motor.HardwareInfo.PlatformMotionTrait.EnableAxis()
    End Sub


    Public Overrides Sub EndEnable()
        _motor.EnableOppSent = True
    End Sub


    Public Overrides Sub EndRunMovement()
        ' The loaded movement becomes current before its target is read. A target equal to the
        ' position leaves goingFwd False, so position 25 with target 25 picks a reverse running
        ' state.
        _motor.CurrentMovement = _motor.LoadedMovement
        Dim goingFwd As Boolean = _motor.CurrentMovement.Position.Value > _motor.Position.Value
        Dim toDo As Double = _motor.CurrentMovement.Position.Value - _motor.Position.Value
        If (goingFwd) Then
            If (_motor.StrictTimingMode) Then
                SetMotorState(MotorState.MotorStateEnum.RunningFwdStrictTiming)
            Else
                SetMotorState(MotorState.MotorStateEnum.RunningFwdTargetTolerance)
            End If
        Else
            If (_motor.StrictTimingMode) Then
                SetMotorState(MotorState.MotorStateEnum.RunningRevStrictTiming)
            Else
                SetMotorState(MotorState.MotorStateEnum.RunningRevTargetTolerance)
            End If
        End If
        _motor.DetailStatus.SetTrajectoryToIncomplete()
        ' Calling PositionChanged on the state just set makes it check the present position
        ' against the new target at once, without waiting for the next position update.
        _motor.State.PositionChanged()

    End Sub


    ''' <summary>
    ''' The caller's needsToSendAccel is not forwarded; False is passed on instead.
    ''' </summary>
    Public Overrides Sub BeginMoveToPosition(ByVal position As Double, Optional ByVal needsToSendAccel As Boolean = False)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginMoveToPosition(position, False)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "MovementLoaded"
        End Get
    End Property
    Public Overrides Function ToString() As String
        ' Needs LoadedMovement to be set, because its Name is read.
        Return "Loaded : " & _motor.LoadedMovement.Name
    End Function
    Public Overrides Sub EndSoftStop()
        SetMotorState(MotorState.MotorStateEnum.Idle)
    End Sub
End Class

End Namespace
