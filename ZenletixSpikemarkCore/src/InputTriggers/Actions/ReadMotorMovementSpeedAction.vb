Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the speed of a motor movement.
	''' </summary>
	Public Class ReadMotorMovementSpeedAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			
			' SetMotorMovementSpeedAction shares this pattern and also requires a numeric first
			' argument.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_SPEED_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor's speed property.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' A param that is not an ActionData throws InvalidCastException at this cast.
			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' Only reads the speed; any value sent with the message is not applied.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Speed}
		End Function

	End Class
End Namespace
