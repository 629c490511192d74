' LM629 version of the platform trait: it reads position errors from the detail-status flags,
' clears them by resetting interrupts, and sends trajectories queued behind a running one without
' acceleration fields. Its jog start loads the filter, position-error limit and a zero-speed jog
' request, then enables the axis, leaving motion to FinishInitingGroupJog, which here sends a
' start-motion request; speed updates on a running move send nothing.
Imports ZENLETIX.Logging

Namespace MotorStates.MotionTraits

Public Class LM629MotionTrait
    Inherits CommonPlatformMotionTrait

    ' Status/ErrorStates

    Public Sub New(motor As Motor)
        MyBase.New(motor)
    End Sub

    Public Overrides ReadOnly Property IsPositionError() As Boolean
        Get
            ' Reports an error only when all three hold: the detail status shows an excessive
            ' position error, abort-on-error is configured, and the motor is off.
            Return _motor.DetailStatus.ExcessivePositionError _
                And _motor.Position.AbortOnPositionError _
                And _motor.DetailStatus.MotorOff
        End Get
    End Property

    Public Overrides Sub ClearPositionError()
        _motor.Connection.IssueRequestNow(MotorOpcodes.RESET_INTERRUPTS & ",1," & MotorOpcodes.RESET_POSITION_ERROR_REGISTER)
    End Sub

    ' MotionType

    Public Overrides Sub LoadTrajectoryWithAnotherRunning(move As Movements.MotorMovement)
        ' Unlike LoadTrajectory, only speed and position are sent, and the speed is converted as
        ' given with no scaling factor or clamp.
        Dim message As String = MotorOpcodes.LOAD_TRAJECTORY_WITHOUT_ACCEL & ",1," _
            & _motor.Speed.ConvertSpeedToMotorUnits(move.Speed) & "," _
            & _motor.Position.ConvertPositionToMotorUnits(move.Position.Value)
        _motor.Connection.IssueRequestNow(message)
        ZENLETIX.Logging.ActivityLog.LogInfo( _
            _motor, _
            String.Format("Move {3} loaded {0} {2}/s for speed and {1} {2}/s^2 for acel", _
            move.Speed, move.Acceleration, _motor.Position.Units, move.Name))
    End Sub

    Public Overrides Sub UpdateSpeed(accel As Double, decel As Double, speed As Double, targetPosition As Double)
        ' This intentionally does nothing
    End Sub

    Public Overrides Function GenerateTrajectoryWithAnotherLoaded(ByVal position As Double, ByVal speed As Double, _
        ByVal accel As Double, ByVal decel As Double) As String
        ' Same fields as LoadTrajectoryWithAnotherRunning, returned as text for the caller to
        ' send.
        Return MotorOpcodes.LOAD_TRAJECTORY_WITHOUT_ACCEL & ",1," & _motor.Speed.ConvertSpeedToMotorUnits(speed) & "," _
            & _motor.Position.ConvertPositionToMotorUnits(position)
    End Function

    ''' <summary>
    ''' Sets the manual speed before entering manual mode, the reverse of PMDMotionTrait's order.
    ''' </summary>
    Public Overrides Sub SwitchToManualControl()
        ' Make sure 128 is stopped
        _motor.Connection.IssueRequestNow( _
                MotorOpcodes.SET_MANUAL_SPEED & ",1,128")

        ' Go into manual control
        _motor.Connection.IssueRequestNow(MotorOpcodes.MANUAL_MODE & ",1")
    End Sub

    Public Overrides Sub GroupJogNoAccel(direction As Integer, _
            newSpeed As Double)
        Dim s As String = GetGroupJogNoAccelMessage(direction, newSpeed)
        _motor.Connection.IssueRequestNow(s)
    End Sub

    Public Overrides Function GetGroupJogNoAccelMessage(direction As Integer, _
            newSpeed As Double) As String
        ' Direction and speed go out unchanged; unlike PMDMotionTrait, the speed sign is not tied
        ' to the direction.
        Return String.Format("{0},1,{1},{2}", _
            MotorOpcodes.GROUP_JOG_NO_ACCEL, direction, _
            _motor.Speed.ConvertSpeedToMotorUnits(newSpeed))
    End Function

    Public Overrides Sub VelocityJogNoAccel(direction As Integer, _
            newSpeed As Double)
        Dim s As String = GetVelocityJogNoAccelMessage(direction, newSpeed)
        _motor.Connection.IssueRequestNow(s)
    End Sub


    Public Overrides Function GetVelocityJogNoAccelMessage(direction As Integer, _
            newSpeed As Double) As String
        Return String.Format("{0},1,{1},{2}", _
            MotorOpcodes.VELOCITY_JOG_NO_ACCEL, direction, _
            _motor.Speed.ConvertSpeedToMotorUnits(newSpeed))
    End Function

    Protected Overrides Sub SendBeginVelocityJogSequence(jogOpcode As String, _
        direction As Integer, accel As Double)
        ActivityLog.LogInfo(_motor.ToString(), String.Format("Loaded {0} for position error. User wanted {1}", _motor.Position.ConvertPositionToUserUnitsNoOffset(_motor.Position.MaxErrorInMotorUnits), _motor.Position.MaxError))
        ActivityLog.LogInfo(_motor.ToString(), String.Format("Loaded {0} for accel", accel))
        ' The jog request starts at speed 0 and is built before the setup requests but sent after
        ' them.
        Dim s As String = String.Format("{0},1,{1},{2},{3}", _
                    jogOpcode, direction, _
                    _motor.Speed.ConvertAccelToMotorUnits(accel), _
                    _motor.Speed.ConvertSpeedToMotorUnits(0))

        ' Issue the commands to start group jog
        ClearPositionError()

        LoadPIDFilter()
        LoadPositionError()

        ' The axis is enabled only after the limits and the jog request are in place; motion
        ' itself starts with FinishInitingGroupJog.
        _motor.Connection.IssueRequestNow(s)
        EnableAxis()
    End Sub

    Public Overrides Sub FinishInitingGroupJog()
        ' Sends the same request as GetFinishInitingGroupJogMessage, by way of StartMotion.
        StartMotion()
    End Sub

    Public Overrides Function GetFinishInitingGroupJogMessage() As String
        Return MotorOpcodes.START_MOTION & ",1"
    End Function

End Class

End Namespace
