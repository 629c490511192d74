Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the offset of a motor movement's spike.
	''' </summary>
	Public Class ReadMotorMovementSpikeOffsetAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			
			' Same base lookup as the other movement reads; only the field returned differs.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_SPIKE_OFFSET_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor's offset.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' A param that is not an ActionData throws InvalidCastException at this cast.
			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' Reads the Offset of the movement's Position spike, leaving the spike unchanged.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Position.Offset}
		End Function

	End Class
End Namespace
