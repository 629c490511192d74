Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the position of a motor movement.
	''' </summary>
	Public Class ReadMotorMovementPositionAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			
			' SetMotorMovementPositionAction uses this same pattern and also requires a numeric
			' first argument.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_POSITION_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor movement's position.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' DirectCast throws InvalidCastException if param is not an ActionData. The packed
			' message data is expected here.
			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' Reports the Value of the movement's Position spike. This is the same field the
			' position setters replace.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Position.Value}
		End Function

	End Class
End Namespace
