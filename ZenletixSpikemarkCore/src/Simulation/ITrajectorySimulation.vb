' Queries a simulated trajectory by millisecond for position and velocity. It also reports the end
' time, the direction, whether the trajectory is a vee profile, and where and when the constant
' speed and decel phases begin.
Namespace Global.Zenletix.SpikemarkCore.Simulation
    Public Interface ITrajectorySimulation

        Function GetPositionAtMillisecond(ByVal i As Integer) As Double
        Function GetVelocityAtMillisecond(ByVal i As Integer) As Double
        Function GetEndTimeMS() As Integer
        Function GetDecelStartPosition() As Double
        Function IsVeeTrajectory() As Boolean
        Function IsMovingForward() As Boolean
        Function GetDecelStartTimeMS() As Integer
        Function GetConstantSpeedTravelDistance() As Double
        Function GetConstantSpeedStartTimeMS() As Integer
        Function GetConstantSpeedStartPosition() As Double
        ''' <summary>
        ''' The acceleration a soft stop from this trajectory slows down with.
        ''' </summary>
        ReadOnly Property Accel As Double

    End Interface
End Namespace
