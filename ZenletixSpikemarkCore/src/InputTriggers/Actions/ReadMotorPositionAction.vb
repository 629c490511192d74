Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Motors
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the position of a motor.
	''' </summary>
	Public Class ReadMotorPositionAction

		Inherits BaseMotorAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="stagehandManager">IStagehandManager object to provide application state.</param>
		Public Sub New(stagehandManager As IStagehandManager)

			MyBase.New(stagehandManager)
			
			' Only the motor name in address container 2 is used.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_POSITION_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor's position.
		''' </summary>
		''' <param name="param">ActionData naming the motor to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' After CanExecute has passed, the motor exists, so GetMotor does not return Nothing
			' here.
			Dim motor As Motor = Me.GetMotor(DirectCast(param, ActionData))

			' Reports the Value of the motor's own Position, not that of any movement.
			Return New OSCResponseMessage(True) With {.Data = motor.Position.Value}
		End Function

	End Class
End Namespace
