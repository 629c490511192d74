' A constant-speed segment of zero length. It starts and ends at one position, reports no distance
' or velocity, and gives its starting position for every millisecond queried.
Imports System
Namespace Simulation.Trajectory
Public Class ZeroConstantSpeedSimulation
	Inherits Zenletix.SpikemarkCore.Simulation.Trajectory.ConstantSpeedSimulation
	Public Sub New(startingPosition As Double)
		MyBase.New()
		Me.StartingPosition = startingPosition
		Me.EndingPosition = startingPosition
	End Sub

	Public Overrides Function GetEndTimeMS() As Integer
		' The end falls one millisecond before the start, so the segment covers no time. For
		' example, a start of 1000 gives an end of 999.
		Return Me.StartingTimeMS - 1
	End Function

	Public Overrides Function GetTotalDistance() As Double
		Return 0
	End Function

	Public Overrides Function GetVelocityAtMillisecond(millisecond As Integer) As Double
		Return 0
	End Function

	Public Overrides Function GetPositionAtMillisecond(millisecond As Integer) As Double
		Return StartingPosition
	End Function
End Class
End Namespace
