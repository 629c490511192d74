Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the value of a motor movement's spike.
	''' </summary>
	Public Class ReadMotorMovementSpikePositionAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			
			' This pattern differs from MOTOR_MOVE_POSITION_PATTERN, yet both actions return the
			' same field.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_SPIKE_POSITION_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor movement's spike position.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' A param that is not an ActionData throws InvalidCastException at this cast.
			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' Position.Value is the same number that ReadMotorMovementPositionAction reports.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Position.Value}
		End Function

	End Class
End Namespace
