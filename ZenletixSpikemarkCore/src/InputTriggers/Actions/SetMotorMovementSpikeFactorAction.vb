Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that sets the factor of a motor movement's spike.
	''' </summary>
	Public Class SetMotorMovementSpikeFactorAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_SPIKE_FACTOR_PATTERN
		End Sub

		''' <summary>
		''' Sets the motor's spike factor.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement and new value.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' Changes the existing Position spike in place. Unlike the position setters, this
			' keeps its Value and Offset.
			motorMove.Position.Factor = DirectCast(param, ActionData).Data

			' Reports the factor read back from the spike.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Position.Factor}
		End Function

		''' <summary>
		''' Checks the message to make sure it has a numeric parameter.
		''' </summary>
		''' <param name="oscMsg">Message to check.</param>
		''' <returns>
		''' True if the first message argument is numeric.
		''' </returns>
		Protected Overrides Function CheckOSCArguments(oscMsg As Message) As Boolean

			' Without a numeric first argument, Data would be NaN and be written as the factor.
			Return oscMsg.IsNumericArgument(0)
		End Function

	End Class
End Namespace
