Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the acceleration of a motor movement.
	''' </summary>
	Public Class ReadMotorMovementAccelerationAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			
			' SetMotorMovementAccelerationAction shares this pattern and also requires a numeric
			' first argument.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_ACCELERATION_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor's acceleration value.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' A param that is not an ActionData throws InvalidCastException at this cast.
			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' Only reads the acceleration; any data sent with the message is ignored.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Acceleration}
		End Function

	End Class
End Namespace
