' Models a stop that branches off an existing trajectory at a given millisecond. It samples the
' old trajectory's position and velocity there and gives them to an internal ramp that decelerates
' to zero speed. Every query is answered from that ramp. The setters ignore their values, so the
' object cannot be changed after construction. The constant-speed queries return zero because a
' stop has no cruise phase.
Imports System
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Simulation.Trajectory
Imports Zenletix.SpikemarkCore.Simulation

Namespace Simulation
Public Class SoftStopTrajectorySimulation
	Implements ITrajectorySimulation
	Private _ramp As RampSimulation

	''' <summary>
	''' A negative decelTime, including the default of -1, reuses the old trajectory's rate. Any
	''' other value sets the rate that reaches zero in that time.
	''' </summary>
	Public Sub New(oldTrajectory As ITrajectorySimulation, startMS As Integer, Optional decelTime As Double = -1)
		_ramp = New RampSimulation()
		_ramp.StartingPosition = oldTrajectory.GetPositionAtMillisecond(startMS)
		_ramp.StartingSpeed = oldTrajectory.GetVelocityAtMillisecond(startMS)
		_ramp.StartingTimeMS = startMS
		_ramp.TargetSpeed = 0
		If decelTime < 0 Then
			_ramp.Accel = oldTrajectory.Accel
		Else
			' This relies on StartingSpeed being set above it. For example, a speed of 500 with a
			' decelTime of 250 gives 2. The sign follows the starting speed. A decelTime of 0
			' gives an infinite rate, or NaN when the speed is also 0.
			_ramp.Accel = _ramp.StartingSpeed / decelTime
		End If
	End Sub


	Public Property Accel As Double Implements ITrajectorySimulation.Accel
		Get
			Return _ramp.Accel
		End Get
		Set(value As Double)
			' Do nothing
		End Set
	End Property

	''' <summary>
	''' The ramp only decelerates, so its single rate serves as both Accel and Decel.
	''' </summary>
	Public Property Decel As Double
		Get
			Return _ramp.Accel
		End Get
		Set(value As Double)
			' Do nothing
		End Set
	End Property

	Function GetConstantSpeedTravelDistance() As Double Implements ITrajectorySimulation.GetConstantSpeedTravelDistance
		Return 0
	End Function

	Function GetDecelStartPosition() As Double Implements ITrajectorySimulation.GetDecelStartPosition
		Return _ramp.StartingPosition
	End Function

	Function GetDecelStartTimeMS() As Integer Implements ITrajectorySimulation.GetDecelStartTimeMS
		Return _ramp.StartingTimeMS
	End Function

	Function GetEndTimeMS() As Integer Implements ITrajectorySimulation.GetEndTimeMS
		Return _ramp.GetEndTimeMS()
	End Function

	Function GetPositionAtMillisecond(i As Integer) As Double Implements ITrajectorySimulation.GetPositionAtMillisecond
		Return _ramp.GetPositionAtMillisecond(i)
	End Function

	Function GetVelocityAtMillisecond(i As Integer) As Double Implements ITrajectorySimulation.GetVelocityAtMillisecond
		Return _ramp.GetVelocityAtMillisecond(i)
	End Function

	''' <summary>
	''' The direction is judged by the sign of the speed at the branch point, so a speed of zero
	''' counts as not moving forward.
	''' </summary>
	Function IsMovingForward() As Boolean Implements ITrajectorySimulation.IsMovingForward
		Return _ramp.StartingSpeed > 0
	End Function

	Function IsVeeTrajectory() As Boolean Implements ITrajectorySimulation.IsVeeTrajectory
		Return True
	End Function

	Property Speed As Double
		Get
			' Nothing converts to 0.0 for a Double, so this always reads zero.
			Return Nothing
		End Get
		Set(value As Double)
			' Do nothing
		End Set
	End Property

	Property StartPosition As Double
		Get
			Return _ramp.StartingPosition
		End Get
		Set(value As Double)
			' Do nothing
		End Set
	End Property

	Property StartSpeed As Double
		Get
			Return _ramp.StartingSpeed
		End Get
		Set(value As Double)
			' Do nothing
		End Set
	End Property

	Property StartTimeMS As Integer
		Get
			Return _ramp.StartingTimeMS
		End Get
		Set(value As Integer)
			' Do nothing
		End Set
	End Property

	Public Property TargetPosition As Double
		Get
			' The target is derived as wherever the ramp comes to rest, which is its position at
			' its own end time.
			Return _ramp.GetPositionAtMillisecond(_ramp.GetEndTimeMS())
		End Get
		Set(value As Double)
			' Do Nothing
		End Set
	End Property

	Public Function GetConstantSpeedStartPosition() As Double Implements ITrajectorySimulation.GetConstantSpeedStartPosition
		Return 0
	End Function

	Public Function GetConstantSpeedStartTimeMS() As Integer Implements ITrajectorySimulation.GetConstantSpeedStartTimeMS
		Return 0
	End Function
End Class
End Namespace
