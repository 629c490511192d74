' Models a motor running one trajectory while a second one is queued. Load commands validate and
' scale their parameters into a builder chained after the running trajectory. START_MOTION builds
' the queued trajectory from the current time and position and hands it to MovementRunning. If the
' running move finishes first, the builder passes to MovementLoaded. Limit-switch events are
' ignored here.
Namespace Simulation.Stagehand.Motor.States
Public Class MovementRunningWithAnotherMovementLoaded
    Inherits MovementRunning

    ''' <summary>
    ''' Holds the queued move's settings until START_MOTION or the end of the current move consumes
    ''' them; LoadedSpeed and LoadedPosition read from it.
    ''' </summary>
    Private ReadOnly _loadedTrajectorySimBuilder As New TrajectorySimulation.Builder
    Public ReadOnly Property LoadedSpeed As Double
        Get
            Return _loadedTrajectorySimBuilder.Speed
        End Get
    End Property

    Public ReadOnly Property LoadedPosition As Integer
        Get
            Return _loadedTrajectorySimBuilder.TargetPosition
        End Get
    End Property

    Public Sub New(motorSim As MotorSim, currentTrajectory As Global.Zenletix.SpikemarkCore.Simulation.ITrajectorySimulation)
        MyBase.New(motorSim, currentTrajectory)
    End Sub

    Public Overrides Function StartMotion(strings As String()) As String
        ' Start time and position are taken when the start command arrives, so the queued move
        ' begins wherever the current one has reached.
        _loadedTrajectorySimBuilder.SetStartTimeMS(Environment.TickCount).SetStartPosition(_motorSim.ActualPosition)

        Dim loadedTrajectorySim = _loadedTrajectorySimBuilder.Build
        ' If the motor is already at the queued target there is nothing to run, so the state goes
        ' to Idle and reports success.
        If Math.Abs(LoadedPosition - _motorSim.ActualPosition) < 1.0E-16 Then
            _motorSim.State = New Idle(_motorSim)
            Return StagehandSim.GenerateResponse(MotorOpcodes.START_MOTION, Stagehand.ErrorCode.NONE)
        End If

        _motorSim.State = New MovementRunning(_motorSim, loadedTrajectorySim)
        Return _motorSim.State.StartMotion(strings)
    End Function

    Public Overrides Function LoadTrajectoryWithoutAccel(params As String()) As String
        Dim msSpeed As Double = MotorSim.NetToMotorSpeed(Double.Parse(params(2)))
        Dim pos As Integer = Integer.Parse(params(3))

        ' An out-of-range position or speed returns to MovementRunning on the current trajectory,
        ' which drops the queued move, and reports AP_OO_RANGE.
        If Not (IsPositionValid(pos)) Or Not (IsSpeedValid(msSpeed)) Then
            _motorSim.State = New MovementRunning(_motorSim, TrajectorySim)
            Return StagehandSim.GenerateResponse(MotorOpcodes.LOAD_TRAJECTORY_WITHOUT_ACCEL, Stagehand.ErrorCode.AP_OO_RANGE)
        End If

        ' Scaling by SAMPLES_PER_SECOND happens after validation, so the range checks see the
        ' unscaled value.
        msSpeed = msSpeed * MotorSim.SAMPLES_PER_SECOND

        _loadedTrajectorySimBuilder.SetPreviousTrajectory(_trajectorySimulation).SetSpeed(msSpeed).SetTargetPosition(pos)
        Return StagehandSim.GenerateResponse(MotorOpcodes.LOAD_TRAJECTORY_WITHOUT_ACCEL, Stagehand.ErrorCode.NONE)
    End Function

    Public Overrides Function LoadTrajectoryWithAnotherRunning(params As String()) As String
        Dim msAccel As Double = MotorSim.NetToMotorSpeed(Double.Parse(params(2)))
        Dim msSpeed As Double = MotorSim.NetToMotorSpeed(Double.Parse(params(3)))
        Dim msPosition As Integer = Integer.Parse(params(4))

        'decel is optional parameter
        Dim msDecel As Double = msAccel
        ' params(5) is optional; when it is absent the index throws and decel stays equal to
        ' accel.
        Try
            msDecel = MotorSim.NetToMotorSpeed(Double.Parse(params(5)))
        Catch e As IndexOutOfRangeException
            ' No decel in parameter string
        End Try

        If Not (IsPositionValid(msPosition)) Or Not (IsSpeedValid(msSpeed)) Or Not (IsAccelValid(msAccel)) Or Not (IsAccelValid(msDecel)) Then
            _motorSim.State = New MovementRunning(_motorSim, TrajectorySim)
            Return StagehandSim.GenerateResponse(MotorOpcodes.LOAD_TRAJECTORY, Stagehand.ErrorCode.AP_OO_RANGE)
        End If

        ' Accelerations scale by SAMPLES_PER_SECOND squared and speed by its first power, matching
        ' their time units.
        msAccel = msAccel * MotorSim.SAMPLES_PER_SECOND * MotorSim.SAMPLES_PER_SECOND
        msDecel = msDecel * MotorSim.SAMPLES_PER_SECOND * MotorSim.SAMPLES_PER_SECOND
        msSpeed = msSpeed * MotorSim.SAMPLES_PER_SECOND

        _loadedTrajectorySimBuilder.SetPreviousTrajectory(_trajectorySimulation).SetAccel(msAccel).SetDecel(msDecel).SetSpeed(msSpeed).SetTargetPosition(msPosition)

        Return MotorOpcodes.LOAD_TRAJECTORY_WITH_ANOTHER_RUNNING & ",0"
    End Function

    ''' <summary>
    ''' When the running trajectory ends first, the loaded one waits for START_MOTION.
    ''' </summary>
    Protected Overrides Function FinishedState() As StateBase
        Return New MovementLoaded(_motorSim, _loadedTrajectorySimBuilder)
    End Function

    Public Overrides Sub ActivateFwdLimit()
    End Sub

    Public Overrides Sub ActivateRevLimit()
    End Sub

    Public Overrides Sub DeactivateFwdLimit()
    End Sub

    Public Overrides Sub DeactivateRevLimit()
    End Sub
End Class
End Namespace
