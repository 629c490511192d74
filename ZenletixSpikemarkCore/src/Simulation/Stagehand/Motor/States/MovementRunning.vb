Imports System.Globalization

Namespace Simulation.Stagehand.Motor.States
''' <summary>
''' The axis follows a trajectory (a move, a jog or a soft stop) until its end time, then rests
''' (FinishedState). Another trajectory loaded meanwhile waits in
''' MovementRunningWithAnotherMovementLoaded for START_MOTION. A limit switch stops the axis.
''' </summary>
Public Class MovementRunning
    Inherits StateBase

    Protected ReadOnly _trajectorySimulation As Global.Zenletix.SpikemarkCore.Simulation.ITrajectorySimulation

    Public Sub New(motorSim As MotorSim, trajectory As Global.Zenletix.SpikemarkCore.Simulation.ITrajectorySimulation)
        MyBase.New(motorSim)
        _trajectorySimulation = trajectory
    End Sub

    Public ReadOnly Property TrajectorySim As Global.Zenletix.SpikemarkCore.Simulation.ITrajectorySimulation
        Get
            Return _trajectorySimulation
        End Get
    End Property

    Protected Overrides Function CurrentTrajectory() As Global.Zenletix.SpikemarkCore.Simulation.ITrajectorySimulation
        Return _trajectorySimulation
    End Function

    Public Overrides Sub Update(newTick As Integer)
        Dim endTime As Integer = _trajectorySimulation.GetEndTimeMS()
        If newTick >= endTime Then
            _motorSim.ActualPosition = CInt(Math.Round(_trajectorySimulation.GetPositionAtMillisecond(endTime)))
            _motorSim.State = FinishedState()
        Else
            _motorSim.ActualPosition = CInt(Math.Round(_trajectorySimulation.GetPositionAtMillisecond(newTick)))
        End If
    End Sub

    ''' <summary>
    ''' The state once the trajectory has ended.
    ''' </summary>
    Protected Overridable Function FinishedState() As StateBase
        Return New Idle(_motorSim)
    End Function

    Public Overrides Function GetSpeed() As Double
        Return _trajectorySimulation.GetVelocityAtMillisecond(Environment.TickCount) / MotorSim.SAMPLES_PER_SECOND
    End Function

    ''' <summary>
    ''' Until the end time the trajectory is not complete, even while it stands still between
    ''' reversing and heading back.
    ''' </summary>
    Public Overrides Function IsMoving() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A trajectory loaded while this one runs waits for START_MOTION; the field layout is the same.
    ''' </summary>
    Public Overrides Function LoadTrajectory(params As String()) As String
        _motorSim.State = New MovementRunningWithAnotherMovementLoaded(_motorSim, _trajectorySimulation)
        Return _motorSim.State.LoadTrajectoryWithAnotherRunning(params)
    End Function

    Public Overrides Function LoadTrajectoryWithAnotherRunning(params As String()) As String
        Return LoadTrajectory(params)
    End Function

    Public Overrides Function LoadTrajectoryWithoutAccel(params As String()) As String
        _motorSim.State = New MovementRunningWithAnotherMovementLoaded(_motorSim, _trajectorySimulation)
        Return _motorSim.State.LoadTrajectoryWithoutAccel(params)
    End Function

    ''' <summary>
    ''' Optional argument: the stop time in seconds. Without it the axis slows with the trajectory's
    ''' acceleration. A negative time means the move ends before a stop would, so it runs on.
    ''' A soft stop never makes a stop already under way take longer.
    ''' </summary>
    Public Overrides Function SoftStop(params As String()) As String
        Dim stopSeconds As Double = -1
        If params.Length > 2 AndAlso Double.TryParse(params(2), NumberStyles.Float, CultureInfo.InvariantCulture, stopSeconds) Then
            If stopSeconds < 0 Then Return Acknowledge(params)
        Else
            stopSeconds = -1
        End If
        Dim stopTrajectory As New SoftStopTrajectorySimulation(_trajectorySimulation, Environment.TickCount, stopSeconds)
        ' A stop already under way that ends sooner is kept.
        If Not (TypeOf _trajectorySimulation Is SoftStopTrajectorySimulation AndAlso _trajectorySimulation.GetEndTimeMS() <= stopTrajectory.GetEndTimeMS()) Then
            _motorSim.State = New MovementRunning(_motorSim, stopTrajectory)
        End If
        Return Acknowledge(params)
    End Function

    ''' <summary>
    ''' Arguments as LOAD_TRAJECTORY. The new speed, accelerations and target take over at once,
    ''' from the present position and speed.
    ''' </summary>
    Public Overrides Function UpdateRunningSpeed(params As String()) As String
        Dim builder As TrajectorySimulation.Builder = ParseTrajectory(params)
        If builder Is Nothing Then
            Return StagehandSim.GenerateResponse(params(0), Stagehand.ErrorCode.AP_OO_RANGE)
        End If
        builder.SetPreviousTrajectory(_trajectorySimulation).SetStartTimeMS(Environment.TickCount).SetStartPosition(_motorSim.ActualPosition)
        _motorSim.State = New MovementRunning(_motorSim, builder.Build())
        Return Acknowledge(params)
    End Function

    Public Overrides Sub ActivateFwdLimit()
        _motorSim.State = New IdleFwdLimit(_motorSim)
    End Sub

    Public Overrides Sub ActivateRevLimit()
        _motorSim.State = New IdleRevLimit(_motorSim)
    End Sub
End Class
End Namespace
