Imports System.Globalization

Namespace Simulation.Stagehand.Motor.States
''' <summary>
''' State of the simulated axis. MotorSim hands each request to a function here, which returns the
''' reply, and each Update step to Update. The defaults are those of an axis at rest in automatic
''' mode: a trajectory is loaded (MovementLoaded) and started with START_MOTION, a jog starts moving
''' at once, manual mode starts stopped (ManualStopped). Arguments arrive as the request split on
''' commas: opcode, axis, then the values in motor units (positions in counts, speeds and
''' accelerations as counts per sample, or per sample squared, times 65536).
''' </summary>
Public MustInherit Class StateBase
    ''' <summary>
    ''' The largest speed (counts per sample) and acceleration (counts per sample squared) the
    ''' motion controller takes.
    ''' </summary>
    Protected Const MAX_SPEED As Double = 16384
    Protected Const MAX_ACCEL As Double = 16384
    ''' <summary>
    ''' A jog heads for a point this many seconds ahead at the jog speed (or for the end of the
    ''' encoder range, whichever is nearer) and stops there if it is never stopped before.
    ''' </summary>
    Private Const JOG_HORIZON_SECONDS As Double = 3600

    Protected ReadOnly _motorSim As MotorSim

    Public Sub New(motorSim As MotorSim)
        _motorSim = motorSim
    End Sub

    Public Overridable Function ReadActualPosition(params As String()) As String
        Return StagehandSim.GenerateResponse(MotorOpcodes.READ_ACTUAL_POSITION, _motorSim.ActualPosition)
    End Function

    Public Overridable Function LimitStatus(params As String()) As String
        Return StagehandSim.GenerateResponse(MotorOpcodes.LIMIT_STATUS, Stagehand.LimitStatus.NO_LIMITS)
    End Function

    Public Overridable Function Enable(params As String()) As String
        _motorSim.AxisEnabled = True
        Return Acknowledge(params)
    End Function

    ''' <summary>
    ''' A disabled axis stops where it is.
    ''' </summary>
    Public Overridable Function Disable(params As String()) As String
        _motorSim.AxisEnabled = False
        StopAxis()
        Return Acknowledge(params)
    End Function

    Public Overridable Function ManualMode(params As String()) As String
        _motorSim.WasSLZAbort = False
        _motorSim.State = New ManualStopped(_motorSim)
        Return Acknowledge(params)
    End Function

    Public Overridable Function AutoMode(params As String()) As String
        Return Acknowledge(params)
    End Function

    Public Overridable Function Kill(params As String()) As String
        StopAxis()
        Return Acknowledge(params)
    End Function

    ''' <summary>
    ''' Outside manual mode the manual speed moves nothing; it is still taken, because the program
    ''' sets it to stop before it enters manual mode.
    ''' </summary>
    Public Overridable Function SetManualSpeed(params As String()) As String
        Return Acknowledge(params)
    End Function

    ''' <summary>
    ''' Only an axis at rest (Idle) takes a new home.
    ''' </summary>
    Public Overridable Function DefineHome(commands As String()) As String
        Return StagehandSim.GenerateResponse(MotorOpcodes.DEFINE_HOME, Stagehand.ErrorCode.WRONG_STATE)
    End Function

    ''' <summary>
    ''' Arguments: accel, speed, position and an optional decel (zero or missing: the accel).
    ''' </summary>
    Public Overridable Function LoadTrajectory(params As String()) As String
        Dim builder As TrajectorySimulation.Builder = ParseTrajectory(params)
        If builder Is Nothing Then
            Return StagehandSim.GenerateResponse(params(0), Stagehand.ErrorCode.AP_OO_RANGE)
        End If
        _motorSim.State = New MovementLoaded(_motorSim, builder)
        Return Acknowledge(params)
    End Function

    ''' <summary>
    ''' Nothing is running, so this is an ordinary load.
    ''' </summary>
    Public Overridable Function LoadTrajectoryWithAnotherRunning(params As String()) As String
        Return LoadTrajectory(params)
    End Function

    ''' <summary>
    ''' Arguments: speed, position. The acceleration and deceleration of the last trajectory loaded
    ''' with them are used.
    ''' </summary>
    Public Overridable Function LoadTrajectoryWithoutAccel(params As String()) As String
        Dim speed As Double = MotorSim.NetToMotorSpeed(ParseNumber(params(2)))
        Dim position As Integer = CInt(ParseNumber(params(3)))
        If Not IsPositionValid(position) Or Not IsSpeedValid(speed) Or _motorSim.TrajectoryAccel <= 0 Then
            Return StagehandSim.GenerateResponse(params(0), Stagehand.ErrorCode.AP_OO_RANGE)
        End If
        Dim builder As TrajectorySimulation.Builder = New TrajectorySimulation.Builder() _
            .SetSpeed(speed * MotorSim.SAMPLES_PER_SECOND).SetTargetPosition(position) _
            .SetAccel(_motorSim.TrajectoryAccel).SetDecel(_motorSim.TrajectoryDecel)
        _motorSim.State = New MovementLoaded(_motorSim, builder)
        Return Acknowledge(params)
    End Function

    ''' <summary>
    ''' Nothing is loaded, so the axis stays at rest.
    ''' </summary>
    Public Overridable Function StartMotion(params As String()) As String
        Return Acknowledge(params)
    End Function

    Public Overridable Function SoftStop(params As String()) As String
        Return Acknowledge(params)
    End Function

    Public Overridable Function UpdateRunningSpeed(params As String()) As String
        Return Acknowledge(params)
    End Function

    ''' <summary>
    ''' Arguments: direction (1 forward, below 1 reverse), accel, speed. The accel is kept for the
    ''' jog speed changes that follow.
    ''' </summary>
    Public Overridable Function VelocityJog(params As String()) As String
        Dim accel As Double = MotorSim.NetToMotorSpeed(ParseNumber(params(3)))
        Dim speed As Double = Math.Abs(MotorSim.NetToMotorSpeed(ParseNumber(params(4))))
        If Not IsAccelValid(accel) Or (speed <> 0 And Not IsSpeedValid(speed)) Then
            Return StagehandSim.GenerateResponse(params(0), Stagehand.ErrorCode.AP_OO_RANGE)
        End If
        _motorSim.JogAccel = accel * MotorSim.SAMPLES_PER_SECOND * MotorSim.SAMPLES_PER_SECOND
        Return Jog(params(0), CInt(ParseNumber(params(2))), speed * MotorSim.SAMPLES_PER_SECOND)
    End Function

    ''' <summary>
    ''' Arguments: direction, speed. Changes the jog speed with the accel of the last VelocityJog;
    ''' speed 0 brings the axis to a stop.
    ''' </summary>
    Public Overridable Function VelocityJogNoAccel(params As String()) As String
        Dim speed As Double = Math.Abs(MotorSim.NetToMotorSpeed(ParseNumber(params(3))))
        If speed <> 0 And Not IsSpeedValid(speed) Then
            Return StagehandSim.GenerateResponse(params(0), Stagehand.ErrorCode.AP_OO_RANGE)
        End If
        Return Jog(params(0), CInt(ParseNumber(params(2))), speed * MotorSim.SAMPLES_PER_SECOND)
    End Function

    Public Overridable Function IsSLZAbort() As Integer
        Return If(_motorSim.WasSLZAbort, Stagehand.BooleanStatus.YES, Stagehand.BooleanStatus.NO)
    End Function

    Public Overridable Sub ActivateRevLimit()
    End Sub

    Public Overridable Sub DeactivateRevLimit()
    End Sub

    Public Overridable Sub ActivateFwdLimit()
    End Sub

    Public Overridable Sub DeactivateFwdLimit()
    End Sub

    ''' <summary>
    ''' Signed speed in counts per sample.
    ''' </summary>
    Public Overridable Function GetSpeed() As Double
        Return 0
    End Function

    ''' <summary>
    ''' Signed acceleration in counts per sample squared.
    ''' </summary>
    Public Overridable Function GetAcceleration() As Double
        Return 0
    End Function

    ''' <summary>
    ''' Called on every MotorSim.Update after the position has been advanced by the speed.
    ''' </summary>
    Public Overridable Sub Update(newTick As Integer)
    End Sub

    ''' <summary>
    ''' Whether a trajectory or a manual speed is moving the axis (the trajectory is not complete).
    ''' </summary>
    Public Overridable Function IsMoving() As Boolean
        Return GetSpeed() <> 0
    End Function

    ''' <summary>
    ''' The trajectory the axis is following, Nothing at rest.
    ''' </summary>
    Protected Overridable Function CurrentTrajectory() As Global.Zenletix.SpikemarkCore.Simulation.ITrajectorySimulation
        Return Nothing
    End Function

    ''' <summary>
    ''' A jog is a trajectory towards a far point at the jog speed; it starts from the speed of the
    ''' trajectory being followed, so changing the jog speed ramps from the present speed. Speed 0
    ''' ramps the axis down to a stop.
    ''' </summary>
    Protected Function Jog(opcode As String, direction As Integer, countsPerSecond As Double) As String
        Dim now As Integer = Environment.TickCount
        Dim current As Global.Zenletix.SpikemarkCore.Simulation.ITrajectorySimulation = CurrentTrajectory()
        If countsPerSecond = 0 Then
            If current IsNot Nothing Then
                Dim stopSeconds As Double = -1
                If _motorSim.JogAccel > 0 Then stopSeconds = Math.Abs(current.GetVelocityAtMillisecond(now)) / _motorSim.JogAccel
                _motorSim.State = New MovementRunning(_motorSim, New SoftStopTrajectorySimulation(current, now, stopSeconds))
            End If
            Return StagehandSim.GenerateResponse(opcode, Stagehand.ErrorCode.NONE)
        End If
        If _motorSim.JogAccel <= 0 Then
            Return StagehandSim.GenerateResponse(opcode, Stagehand.ErrorCode.WRONG_STATE)
        End If
        Dim sign As Integer = If(direction >= 1, 1, -1)
        Dim target As Double = _motorSim.ActualPosition + sign * countsPerSecond * JOG_HORIZON_SECONDS
        target = Math.Max(Math.Min(target, Global.Zenletix.SpikemarkCore.Position.MAX_FWD_ENCODER_COUNTS), Global.Zenletix.SpikemarkCore.Position.MIN_REV_ENCODER_COUNT)
        Dim builder As TrajectorySimulation.Builder = New TrajectorySimulation.Builder() _
            .SetStartTimeMS(now).SetStartPosition(_motorSim.ActualPosition).SetTargetPosition(target) _
            .SetSpeed(countsPerSecond).SetAccel(_motorSim.JogAccel).SetDecel(_motorSim.JogAccel)
        If current IsNot Nothing Then builder.SetPreviousTrajectory(current)
        _motorSim.State = New MovementRunning(_motorSim, builder.Build())
        Return StagehandSim.GenerateResponse(opcode, Stagehand.ErrorCode.NONE)
    End Function

    ''' <summary>
    ''' Reads accel, speed, position and decel (fields 2 to 5) into a builder in counts, counts per
    ''' second and counts per second squared, and keeps accel and decel for loads without them.
    ''' Nothing when a value is out of range.
    ''' </summary>
    Protected Function ParseTrajectory(params As String()) As TrajectorySimulation.Builder
        Dim accel As Double = MotorSim.NetToMotorSpeed(ParseNumber(params(2)))
        Dim speed As Double = MotorSim.NetToMotorSpeed(ParseNumber(params(3)))
        Dim position As Integer = CInt(ParseNumber(params(4)))
        Dim decel As Double = 0
        If params.Length > 5 Then decel = MotorSim.NetToMotorSpeed(ParseNumber(params(5)))
        If decel <= 0 Then decel = accel
        If Not IsPositionValid(position) Or Not IsSpeedValid(speed) Or Not IsAccelValid(accel) Or Not IsAccelValid(decel) Then
            Return Nothing
        End If
        Dim samplesSquared As Double = MotorSim.SAMPLES_PER_SECOND * MotorSim.SAMPLES_PER_SECOND
        _motorSim.TrajectoryAccel = accel * samplesSquared
        _motorSim.TrajectoryDecel = decel * samplesSquared
        Return New TrajectorySimulation.Builder() _
            .SetSpeed(speed * MotorSim.SAMPLES_PER_SECOND).SetTargetPosition(position) _
            .SetAccel(_motorSim.TrajectoryAccel).SetDecel(_motorSim.TrajectoryDecel)
    End Function

    ''' <summary>
    ''' Numbers are sent without grouping; a decimal point is a period.
    ''' </summary>
    Protected Shared Function ParseNumber(value As String) As Double
        Return Double.Parse(value, NumberStyles.Float, CultureInfo.InvariantCulture)
    End Function

    Protected Function IsPositionValid(position As Integer) As Boolean
        Return position >= Global.Zenletix.SpikemarkCore.Position.MIN_REV_ENCODER_COUNT And position <= Global.Zenletix.SpikemarkCore.Position.MAX_FWD_ENCODER_COUNTS
    End Function

    ''' <summary>
    ''' Counts per sample; a trajectory needs a speed above zero.
    ''' </summary>
    Protected Function IsSpeedValid(speed As Double) As Boolean
        Return speed > 0 And speed <= MAX_SPEED
    End Function

    ''' <summary>
    ''' Counts per sample squared; an acceleration of zero would never get anywhere.
    ''' </summary>
    Protected Function IsAccelValid(accel As Double) As Boolean
        Return accel > 0 And accel <= MAX_ACCEL
    End Function

    ''' <summary>
    ''' Stops the axis at once, keeping a limit state it is in.
    ''' </summary>
    Protected Sub StopAxis()
        If Not TypeOf _motorSim.State Is Idle Then
            _motorSim.State = New Idle(_motorSim)
        End If
        _motorSim.Speed = 0
    End Sub

    ''' <summary>
    ''' The "opcode,0" reply of a command that was taken, with the opcode it was sent with.
    ''' </summary>
    Protected Shared Function Acknowledge(params As String()) As String
        Return StagehandSim.GenerateResponse(params(0), Stagehand.ErrorCode.NONE)
    End Function
End Class
End Namespace
