Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Motors
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Deprecated command that set the ramp time of a motor movement.
	''' </summary>
	Public Class SetMotorMovementRampTimeAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			' The old ramp-time address is kept so senders receive an explanation rather than a
			' change.
			Me._oscAddressPattern = OSCAddressDictionary.OLD_MOTOR_MOVE_RAMP_TIME_PATTERN
		End Sub

		''' <summary>
		''' Executes this action. Reports that the pattern has been deprecated.
		''' </summary>
		''' <param name="param">Cue parameter for this action.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' Fails on every call; the movement is never modified.
			Return New OSCResponseMessage(False, "") _
					 With {.Message = "This pattern has been deprecated in Spikemark v6 check the docs for the new one."}
		End Function

		''' <summary>
		''' Checks the message to make sure it has a numeric parameter.
		''' </summary>
		''' <param name="oscMsg">Message to check.</param>
		''' <returns>
		''' True if the first message argument is numeric.
		''' </returns>
		Protected Overrides Function CheckOSCArguments(oscMsg As Message) As Boolean

			' A numeric first argument is still required, although Execute never reads it.
			Return oscMsg.IsNumericArgument(0)
		End Function

	End Class
End Namespace
