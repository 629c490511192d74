Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Stagehand
Imports Zenletix.SpikemarkCore.MotorStates.GroupStates

Namespace MotorStates
Partial Public Class MotorState
    ''' <summary>
    ''' A group receives a freshly constructed GroupDisconnected. A single motor switches to the
    ''' shared Disconnected entry of its States table.
    ''' </summary>
    Public Overridable Sub NetworkClosed()
        Dim mg As MotorGroup = TryCast(Stagehand, MotorGroup)
        If mg Is Nothing Then
            SetMotorState(MotorStateEnum.Disconnected)
        Else
            mg.State = New GroupDisconnected(mg)
        End If
    End Sub

    ''' <summary>
    ''' The base Begin/End hooks in this file do nothing. A state that does not override a hook
    ''' silently ignores that request.
    ''' </summary>
    Public Overridable Sub NetworkConnected()
    End Sub

    Public Overridable Sub BeginEnable()
    End Sub
    Public Overridable Sub EndEnable()
    End Sub
    Public Overridable Sub BeginDisable()
    End Sub
    ''' <summary>
    ''' The disable operation is finished, so the pending-enable marker is cleared.
    ''' </summary>
    Public Overridable Sub EndDisable()
        _motor.EnableOppSent = False
    End Sub

    ''' <summary>
    ''' StartMovingToPosition calls this on the directional move state after switching to it. The
    ''' base version does nothing.
    ''' </summary>
    Public Overridable Sub BeginMoveToPosition(position As Double, Optional needsToSendAccel As Boolean = False)
    End Sub
    Public Overridable Sub BeginManualMode()
    End Sub
    Public Overridable Sub EndManualMode()
    End Sub
    Public Overridable Sub BeginGroupJog(direction As Integer, accel As Double)
    End Sub

    Public Overridable Sub EndGroupJog()
    End Sub
    Public Overridable Sub AbortGroupJog()
    End Sub
    Public Overridable Sub BeginVelocityJog(direction As Integer, accel As Double)
    End Sub

    Public Overridable Sub EndVelocityJog()
    End Sub
    Public Overridable Sub BeginChangeVelocityJogSpeed(direction As Integer, newSpeed As Double)
    End Sub
    Public Overridable Sub EndChangeVelocityJogSpeed()
    End Sub
    Public Overridable Sub AbortVelocityJog()
    End Sub

    Public Overridable Sub BeginChangeGroupJogSpeed(
        direction As Integer,
        velocity As Double
    )
    End Sub

    Public Overridable Sub EndChangeGroupJogSpeed()
    End Sub

    Public Overridable Sub BeginManualSpeed(speed As Integer)
    End Sub
    Public Overridable Sub EndManualSpeed()
    End Sub
    Public Overridable Sub PositionChanged() Implements IStatePosition.PositionChanged
    End Sub
    Public Overridable Sub PositionReset() Implements IStatePosition.PositionReset
    End Sub
    ''' <summary>
    ''' A position scale change triggers a speed-changed notification on the motor.
    ''' </summary>
    Public Overridable Sub PositionScaleChanged() Implements IStatePosition.PositionScaleChanged
        _motor.NotifySpeedChanged()
    End Sub


    Public Overridable Sub BeginAutoMode()
    End Sub
    Public Overridable Sub EndAutoMode()
    End Sub
    Public Overridable Sub LimitSwitchesChanged() Implements IStateFaults.LimitSwitchesChanged
    End Sub

    ''' <summary>
    ''' Each switch handler below reacts only when the switch becomes Activated. A change back to
    ''' inactive leaves the current state as it is.
    ''' </summary>
    Public Overridable Sub UltimateLimitSwitchChanged() Implements IStateFaults.UltimateLimitSwitchChanged
        If _motor.Faults.UltimateLimitSwitch = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.UltimateLimit)
        End If
    End Sub
    Public Overridable Sub XGrooveSwitchChanged() Implements IStateFaults.XGrooveSwitchChanged
        If _motor.Faults.XGrooveSwitch = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.XGroove)
        End If
    End Sub

    ''' <summary>
    ''' Only a drive fault asks HandleDriveError to read the drive's fault details. The other fault
    ''' handlers pass False.
    ''' </summary>
    Public Overridable Sub DriveFaultChanged() Implements IStateFaults.DriveFaultChanged
        If _motor.Faults.DriveFault = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.DriveFault)
            HandleDriveError(True)
        End If
    End Sub
    Public Overridable Sub BrakeFaultChanged() Implements IStateFaults.BrakeFaultChanged
        If _motor.Faults.BrakeFault = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.BrakeFault)
            HandleDriveError(False)
        End If
    End Sub
    Public Overridable Sub StagehandBusyFaultChanged() Implements IStateFaults.StagehandBusyFaultChanged
        If _motor.Faults.StagehandBusyFault = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.StagehandBusyFault)
            HandleDriveError(False)
        End If
    End Sub
    Public Overridable Sub ExternalFaultChanged() Implements IStateFaults.ExternalFaultChanged
        If _motor.Faults.ExternalFault = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.ExternalFault)
            HandleDriveError(False)
        End If
    End Sub

    ''' <summary>
    ''' Both checks run in sequence. If the load cell reports both overweight and underweight,
    ''' Underweight is assigned last and wins. An unknown (Nothing) reading counts as False.
    ''' </summary>
    Public Overridable Sub LoadCellStateChanged() Implements IStateLoadCell.LoadCellStateChanged
        If _motor.LoadCell.MotorIsOverweight.GetValueOrDefault Then
            SetMotorState(MotorStateEnum.Overweight)
        End If

        If _motor.LoadCell.MotorIsUnderweight.GetValueOrDefault Then
            SetMotorState(MotorStateEnum.Underweight)
        End If
    End Sub

    Public Overridable Sub LoadCellMismatch() Implements IStateLoadCell.LoadCellMismatch
        If _motor.LoadCell.LoadCellIsMismatched Then
            SetMotorState(MotorStateEnum.LoadCellMismatch)
        End If
    End Sub

    Public Overridable Sub SLZMismatch() Implements IStateSpeed.SLZMismatch
        If _motor.Speed.SLZMismatch Then
            SetMotorState(MotorStateEnum.SpeedLimitedZoneMismatch)
        End If
    End Sub

    Public Overridable Sub EncoderError() Implements IStatePosition.EncoderError
        If _motor.Position.IsEncoderError Then
            SetMotorState(MotorStateEnum.EncoderError)
        End If
    End Sub

    Public Overridable Sub FwdInterlockChanged() Implements IStateFaults.FwdInterlockChanged
        If _motor.Faults.FwdInterlock = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.FwdInterlock)
        End If
    End Sub

    Public Overridable Sub RevInterlockChanged() Implements IStateFaults.RevInterlockChanged
        If _motor.Faults.RevInterlock = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.RevInterlock)
        End If
    End Sub

    Public Overridable Sub AllStopInterlockChanged() Implements IStateFaults.AllStopInterlockChanged
        If _motor.Faults.AllStopInterlock = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.AllStopInterlock)
        End If
    End Sub

    ''' <summary>
    ''' The EStop flag is recorded in both directions, but only a stop changes state. It then moves
    ''' to EStop and tells the head of the current movement, if any. A release only clears the flag.
    ''' </summary>
    Public Overridable Sub EStopChanged(stopped As Boolean)
        _motor.Faults.EStop = stopped
        If stopped Then
            SetMotorState(MotorStateEnum.EStop)
            HandleDriveError(False)
            If _motor.CurrentMovement IsNot Nothing Then
                _motor.CurrentMovement.GetHead.EStopHappened()
            End If
        End If
    End Sub

    Public Overridable Sub SlzAbortChanged() Implements IStateFaults.SlzAbortChanged
        If _motor.Faults.SlzAbort = SwitchState.Activated Then
            SetMotorState(MotorStateEnum.SpeedLimitedZoneAbort)
        End If
    End Sub

    ''' <summary>
    ''' This parameterless interface overload does nothing. The Boolean overload above carries the
    ''' e-stop handling.
    ''' </summary>
    Public Overridable Sub EStopChanged() Implements IStateFaults.EStopChanged
    End Sub

    ''' <summary>
    ''' Returns at once when the drive family is Undetectable or Unknown. Fault detection runs only
    ''' when requested and the drive is not auto-tuning, so a False argument leads to no drive call.
    ''' </summary>
    Protected Sub HandleDriveError(shouldReadFault As Boolean)
        If _motor.Drive.DriveFamily = Drive.DriveFamilyEnum.Undetectable OrElse _motor.Drive.DriveFamily = Drive.DriveFamilyEnum.Unknown Then
            Return
        End If
        If shouldReadFault AndAlso Not _motor.Drive.IsAutoTuning Then
            _motor.Drive.DetectFaults()
        End If
    End Sub

    ''' <summary>
    ''' These commands are issued by the user when performing USBDAS tasks
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub BeginKill()
    End Sub
    ''' <summary>
    ''' Or evaluates both operands. The motor drops to Idle if it is soft stopping or running; any
    ''' other state is left unchanged.
    ''' </summary>
    Public Overridable Sub EndKill()
        If _motor.State Is _motor.States(MotorStateEnum.SoftStopping) Or _motor.IsRunning Then
            SetMotorState(MotorStateEnum.Idle)
        End If
    End Sub
    Public Overridable Sub ExcessivePositionError()
    End Sub
    Public Overridable Sub BeginLoadMovement(move As Movement)
    End Sub
    Public Overridable Sub EndLoadMovement()
    End Sub
    Public Overridable Sub BeginUnloadMovement(move As Movement)
    End Sub
    Public Overridable Sub EndUnloadMovement(move As Movement)
    End Sub
    Public Overridable Sub BeginRunMovement()
    End Sub
    Public Overridable Sub EndRunMovement()
    End Sub
    Public Overridable Sub StartGroupProfile()
    End Sub

    ''' <summary>
    ''' Motion is aborted unless the motor uses zero-speed brake release.
    ''' </summary>
    Protected Sub EndMotion()
        If Not _motor.IsZeroSpeedBrakeRelease Then
            KillAndDisableMotor()
        End If
    End Sub

    ''' <summary>
    ''' States are taken from the motor's States table, not constructed. Repeated transitions to the
    ''' same state reuse one instance.
    ''' </summary>
    Protected Overridable Sub SetMotorState(newState As MotorStateEnum)
        _motor.State = _motor.States(newState)
    End Sub

    ''' <summary>
    ''' Direction comes from comparing the current position with the target. For example, at 10 with
    ''' target 25 the state becomes MoveToPositionFwd, unless the motor sits in ForwardLimit. An
    ''' equal target, or a move blocked by the matching limit state, leaves the state unchanged.
    ''' </summary>
    Protected Sub StartMovingToPosition(newPosition As Double, Optional needsToSendAccel As Boolean = False)
        If _motor.Position.Value < newPosition AndAlso Not (_motor.State Is _motor.States(MotorStateEnum.ForwardLimit)) Then
            SetMotorState(MotorStateEnum.MoveToPositionFwd)
            ' _motor.State has just been replaced, so this call reaches the new move state, not
            ' Me.
            _motor.State.BeginMoveToPosition(newPosition, needsToSendAccel)
        ElseIf _motor.Position.Value > newPosition AndAlso Not (_motor.State Is _motor.States(MotorStateEnum.ReverseLimit)) Then
            SetMotorState(MotorStateEnum.MoveToPositionRev)
            _motor.State.BeginMoveToPosition(newPosition, needsToSendAccel)
        End If
    End Sub

    ''' <summary>
    ''' A single motor stops through its platform trait and enters SoftStopping. A group soft-stops
    ''' its children and schedules a stop through its switchboard, without changing its own state
    ''' here.
    ''' </summary>
    Public Overridable Sub BeginSoftStop()
        Dim mg As MotorGroup = TryCast(Stagehand, MotorGroup)
        If mg Is Nothing Then
            _motor.HardwareInfo.PlatformMotionTrait.SoftStop()
            SetMotorState(MotorStateEnum.SoftStopping)
            _motor.DetailStatus.SetTrajectoryToIncomplete()
        Else
            mg.SoftStopChildren()
            mg.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.ScheduleStop)
        End If
    End Sub

    Public Overridable Sub EndSoftStop()
        _motor.DetailStatus.SetTrajectoryToIncomplete()
    End Sub

    ''' <summary>
    ''' Hardware without CAT1 deceleration falls back to BeginSoftStop through virtual dispatch, so
    ''' a state that overrides BeginSoftStop also governs this fallback.
    ''' </summary>
    Public Overridable Sub BeginCAT1Stop()
        If Not _motor.HardwareInfo.SupportsCAT1Deceleration Then
            BeginSoftStop()
            Return
        End If

        Dim mg As MotorGroup = TryCast(Stagehand, MotorGroup)
        If mg Is Nothing Then
            _motor.HardwareInfo.RequestCAT1Stop()
            SetMotorState(MotorStateEnum.SoftStopping)
            _motor.DetailStatus.SetTrajectoryToIncomplete()
        Else
            mg.CAT1StopChildren()
            mg.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.ScheduleStop)
        End If
    End Sub

    Public Overridable Sub EndCAT1Stop()
        _motor.DetailStatus.SetTrajectoryToIncomplete()
    End Sub
    Public Overridable Sub MovementTimeExpired()
    End Sub
    Public Overridable Sub SetInactive()
        ' The group test here casts _motor, whereas NetworkClosed and the stop methods cast
        ' Stagehand.
        Dim mg As MotorGroup = TryCast(_motor, MotorGroup)
        If mg IsNot Nothing Then
            mg.State = New GroupInactive(mg)
        Else
            SetMotorState(MotorStateEnum.Inactive)
        End If
    End Sub
    Public Overridable Sub SetActive()
    End Sub

    Public Overridable Sub BeginReset()
    End Sub
    Public Overridable Sub EndReset()
    End Sub

    Public Overridable Sub EnableGroupMotion()
        ' Position error is cleared before group motion is enabled.
        _motor.HardwareInfo.PlatformMotionTrait.ClearPositionError()
        _motor.HardwareInfo.PlatformMotionTrait.EnableGroupMotion()
    End Sub
    Public Overridable Sub DisableGroupMotion()
        _motor.HardwareInfo.PlatformMotionTrait.DisableGroupMotion()
    End Sub

    Public Overridable Sub BeginIncrementalMove(
        offset As Double,
        Optional delayStartMS As Integer = 700
    )
    End Sub

    Public Overridable Sub BeginMovementCompleted()
    End Sub

    Public Overridable Sub EndMovementCompleted()
    End Sub

    ''' <summary>
    ''' The sequence disables group motion, then kills the axis, then disables it, and only then
    ''' switches to GroupError.
    ''' </summary>
    Public Overridable Sub BeginGroupFault()
        DisableGroupMotion()
        ZENLETIX.Logging.ActivityLog.LogInfo(Me, "Group faulting 4")

        _motor.HardwareInfo.PlatformMotionTrait.KillAxis()
        _motor.HardwareInfo.PlatformMotionTrait.DisableAxis()
        ' Have to change the state so this can only be run once
        SetMotorState(MotorStateEnum.GroupError)
    End Sub

    Public Overridable Sub EndGroupFault()
    End Sub

    Public Overridable Sub BeginStartJog(direction As Integer)
    End Sub
    Public Overridable Sub EndStartJog()
    End Sub
    Public Overridable Sub BeginChangeJogSpeed(direction As Integer, speed As Double)
    End Sub
    ''' <summary>
    ''' The base state has no jog message and returns an empty string.
    ''' </summary>
    Public Overridable Function GetJogMessage(direction As Integer, newSpeed As Double) As String
        Return ""
    End Function
    Public Overridable Sub EndChangeJogSpeed()
    End Sub
    Public Overridable Sub BeginEndJog()
    End Sub
    Public Overridable Sub EndEndJog()
    End Sub

    Public Overridable Sub BeginUpdateSpeed(
        accel As Double,
        decel As Double,
        speed As Double,
        targetPosition As Double
    )
    End Sub
    Public Overridable Sub EndUpdateSpeed()
    End Sub

    Public Overrides Function ToString() As String
        Return "Motor State"
    End Function

    ''' <summary>
    ''' All stop-on-finish paths in this class funnel into the motor's AbortMotionFast.
    ''' </summary>
    Protected Sub KillAndDisableMotor()
        _motor.AbortMotionFast()
    End Sub
End Class
End Namespace
