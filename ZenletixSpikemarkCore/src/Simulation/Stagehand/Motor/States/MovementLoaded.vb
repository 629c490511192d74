Namespace Simulation.Stagehand.Motor.States
''' <summary>
''' At rest with a trajectory loaded. START_MOTION runs it from the present position; KILL drops
''' it. A new load replaces it.
''' </summary>
Public Class MovementLoaded
    Inherits Idle

    Private ReadOnly _trajectorySimBuilder As TrajectorySimulation.Builder

    Public Sub New(motorSim As MotorSim, trajectorySimBuilder As TrajectorySimulation.Builder)
        MyBase.New(motorSim)
        _trajectorySimBuilder = trajectorySimBuilder
    End Sub

    Public Overrides Function StartMotion(params As String()) As String
        _motorSim.WasSLZAbort = False
        Dim trajectory As TrajectorySimulation = _trajectorySimBuilder.SetStartTimeMS(Environment.TickCount).SetStartPosition(_motorSim.ActualPosition).Build()
        If CInt(Math.Round(_trajectorySimBuilder.TargetPosition)) = _motorSim.ActualPosition Then
            _motorSim.State = New Idle(_motorSim)
        Else
            _motorSim.State = New MovementRunning(_motorSim, trajectory)
        End If
        Return Acknowledge(params)
    End Function

    Public Overrides Function Kill(params As String()) As String
        _motorSim.State = New Idle(_motorSim)
        Return Acknowledge(params)
    End Function
End Class
End Namespace
