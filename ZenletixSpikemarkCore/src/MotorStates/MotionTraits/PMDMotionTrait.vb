' PMD version of the platform trait: it reads position errors from the event and activity status,
' clears them with a dedicated request, and loads trajectories queued behind a running move with
' full acceleration, speed scaling and clamping. Running speed updates, soft stops that can carry
' a negative time, and velocity-jog requests whose speed sign follows the direction belong to this
' platform. Its jog start loads the filter and position-error limit and queues the jog request,
' and the axis is enabled later by the finishing request.
Imports ZENLETIX.Logging

Namespace MotorStates.MotionTraits

Public Class PMDMotionTrait
    Inherits CommonPlatformMotionTrait

    ' Status/ErrorStates

    Public Sub New(motor As Motor)
        MyBase.New(motor)
    End Sub

    Public Overrides ReadOnly Property IsPositionError() As Boolean
        Get
            ' An error counts only when abort-on-error is configured, the event status shows a
            ' motion error and the motor is no longer in motion.
            Return _motor.Position.AbortOnPositionError _
                    And _motor.EventStatus.MotionError _
                    And Not _motor.ActivityStatus.InMotion
        End Get
    End Property

    Public Overrides Sub ClearPositionError()
        _motor.Connection.IssueRequestNow(MotorOpcodes.CLEAR_POSITION_ERROR & ",1")
    End Sub

    ''' <summary>
    ''' Overrides the base, which would call ClearPositionError, so nothing is sent while a move
    ''' runs on this platform.
    ''' </summary>
    Public Overrides Sub ClearPositionErrorWhileRunning()
        ' This intentionally does nothing
    End Sub

    ' MotionType

    Public Overrides Sub LoadTrajectoryWithAnotherRunning(move As Movements.MotorMovement)
        ' Scales and clamps the speed as LoadTrajectory does, e.g. a result above _motor.Speed.Max
        ' is sent as Max and a negative one as 0.
        Dim speed As Double = move.Speed * move.GetMotorSpeedScalingFactor()
        If speed < 0 Then speed = 0
        If speed > _motor.Speed.Max Then speed = _motor.Speed.Max

        Dim message As String = MotorOpcodes.LOAD_TRAJECTORY_WITH_ANOTHER_RUNNING & ",1," _
            & _motor.Speed.ConvertAccelToMotorUnits(move.Acceleration) & "," _
            & _motor.Speed.ConvertSpeedToMotorUnits(speed) & "," _
            & _motor.Position.ConvertPositionToMotorUnits(move.Position.Value) & "," _
            & _motor.Speed.ConvertAccelToMotorUnits(move.Deceleration) & ",0"
        _motor.Connection.IssueRequestNow(message)
        ActivityLog.LogInfo(_motor.ToString(), String.Format("Move {0} loaded {1} {2}/s for speed {3} {4}/s^2 for acel and {5} {6}/s^2 for decl", New Object() {move.Name, move.Speed, _motor.Position.Units, move.Acceleration, _motor.Position.Units, move.Deceleration, _motor.Position.Units}))
    End Sub

    Public Overrides Function GenerateTrajectoryWithAnotherLoaded(ByVal position As Double, ByVal speed As Double, _
        ByVal accel As Double, ByVal decel As Double) As String
        ' On this platform a trajectory loaded behind another uses the same request as a plain
        ' GenerateTrajectory.
        Return GenerateTrajectory(position, speed, accel, decel)
    End Function

    Public Overrides Sub UpdateSpeed(accel As Double, decel As Double, speed As Double, targetPosition As Double)
        ' Same field order as LoadTrajectory, with targetPosition in place of the move position
        ' and no speed scaling or clamp.
        Dim s As String = MotorOpcodes.UPDATE_RUNNING_SPEED & ",1," _
            & _motor.Speed.ConvertAccelToMotorUnits(accel) & "," _
            & _motor.Speed.ConvertSpeedToMotorUnits(speed) & "," _
            & _motor.Position.ConvertPositionToMotorUnits(targetPosition) & "," _
            & _motor.Speed.ConvertAccelToMotorUnits(decel) & ",0"
        _motor.Connection.IssueRequestNow(s)
        ActivityLog.LogInfo(_motor.ToString(), String.Format("Updating {0}'s speed to {1} {2}/s, accel to {3} {4}/s^2, and decl to {5} {6}/s^2", _motor.Name, speed, _motor.Position.Units, accel, _motor.Position.Units, decel, _motor.Position.Units))
        _motor.Connection.IssueRequestNow(s)
    End Sub

    ''' <summary>
    ''' Enters manual mode before setting the manual speed, the reverse of LM629MotionTrait's order.
    ''' </summary>
    Public Overrides Sub SwitchToManualControl()
        _motor.Connection.IssueRequestNow(MotorOpcodes.MANUAL_MODE & ",1")
        _motor.Connection.IssueRequestNow( _
                MotorOpcodes.SET_MANUAL_SPEED & ",1,128")
    End Sub

    Public Overrides Sub GroupJogNoAccel(direction As Integer, _
        newSpeed As Double)
        Dim s As String = GetGroupJogNoAccelMessage(direction, newSpeed)
        _motor.Connection.IssueRequestNow(s)
    End Sub

    Public Overrides Function GetGroupJogNoAccelMessage(direction As Integer, _
        newSpeed As Double) As String
        Return GetVelocityNoAccelMessage( _
            MotorOpcodes.GROUP_JOG_NO_ACCEL, direction, newSpeed)
    End Function

    Public Overrides Sub VelocityJogNoAccel(direction As Integer, _
        newSpeed As Double)
        _motor.Connection.IssueRequestNow(GetVelocityNoAccelMessage( _
            MotorOpcodes.VELOCITY_JOG_NO_ACCEL, direction, newSpeed))
    End Sub

    Public Overrides Function GetVelocityJogNoAccelMessage(direction As Integer, _
            newSpeed As Double) As String
        Return GetVelocityNoAccelMessage( _
            MotorOpcodes.VELOCITY_JOG_NO_ACCEL, direction, newSpeed)
    End Function

    Public Overrides Function GetFinishInitingGroupJogMessage() As String
        ' The base FinishInitingGroupJog sends this, so on PMD the jog is finished by enabling the
        ' axis rather than by a start-motion request.
        Return MotorOpcodes.ENABLE_AXIS & ",1"
    End Function

    Public Overrides Function GenerateSoftStopMessage() As String
        ' The soft-stop time is sent positive unless the running move has less than SoftStopTime +
        ' 0.8 remaining, in which case it is negated. For example, SoftStopTime 2 with 2.5 left
        ' sends -2. With no running move it stays positive.
        Dim soft As Double = _motor.SoftStopTime
        ' Refreshes TimeRemaining before the comparison below; with no current movement the call
        ' is skipped.
        _motor.CurrentMovement?.UpdateTimeRemaining()
        If (_motor.CurrentMovement IsNot Nothing) AndAlso _motor.CurrentMovement.State.IsRunning _
            AndAlso (_motor.CurrentMovement.TimeRemaining < (_motor.SoftStopTime + 0.8)) _
        Then
            soft = _motor.SoftStopTime * (-1)
        End If
        Return MotorOpcodes.SOFT_STOP & ",1," & soft
    End Function

    Protected Overrides Sub SendBeginVelocityJogSequence(jogOpcode As String, _
            direction As Integer, accel As Double)
        ActivityLog.LogInfo(_motor.ToString(), String.Format("Loaded {0} for position error during velocity jogging.", _motor.Position.MaxError))
        ActivityLog.LogInfo(_motor.ToString(), String.Format("Loaded {0} for accel during velocity jogging.", accel))
        Dim s As String = String.Format("{0},1,{1},{2},{3}", _
                    jogOpcode, direction, _
                    _motor.Speed.ConvertAccelToMotorUnits(accel), _
                    _motor.Speed.ConvertSpeedToMotorUnits(0))

        ' Issue the commands to start group jog
        ClearPositionError()

        LoadPIDFilter()

        ' The limit is always sent with the plain position-error opcode, whatever
        ' AbortOnPositionError is, from MaxError converted without offset.
        Dim pos As Integer = _motor.Position.ConvertPositionToMotorUnitsNoOffset(_motor.Position.MaxError)
        _motor.Connection.IssueRequestNow(MotorOpcodes.LOAD_POSITION_ERROR & _
            ",1," & pos)

        ' The jog request goes out through IssueRequest rather than IssueRequestNow, and no
        ' enable-axis request follows here.
        _motor.Connection.IssueRequest(s)
    End Sub

    Private Function GetVelocityNoAccelMessage(ByVal opcode As String, _
            ByVal direction As Integer, ByVal newSpeed As Double) As String
        ' Any direction below 1 sends a negated speed: direction 0 with speed 5 converts -5, while
        ' direction 1 with speed 5 converts 5.
        If direction < 1 Then
            newSpeed *= -1.0
        End If
        Return String.Format("{0},1,{1},{2}", _
            opcode, direction, _
            _motor.Speed.ConvertSpeedToMotorUnits(newSpeed))
    End Function

End Class

End Namespace
