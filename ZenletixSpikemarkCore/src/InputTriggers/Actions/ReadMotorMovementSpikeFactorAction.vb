Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the factor of a motor movement's spike.
	''' </summary>
	Public Class ReadMotorMovementSpikeFactorAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			
			' SetMotorMovementSpikeFactorAction shares this pattern and also requires a numeric
			' first argument.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_SPIKE_FACTOR_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor's spike factor.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' A param that is not an ActionData throws InvalidCastException at this cast.
			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' Reads the Factor of the movement's Position spike. Any number sent along is ignored.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Position.Factor}
		End Function

	End Class
End Namespace
