Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Cues
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Deprecated command that set the ramp time for a cue.
	''' </summary>
	Public Class SetCueRampTimeAction

		Inherits BaseCueAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager)

			MyBase.New(cueProvider)
			
			' ReadCueRampTimeAction uses this same pattern; the numeric argument check is the only
			' difference shown between the two.
			Me._oscAddressPattern = OSCAddressDictionary.OLD_CUE_RAMP_TIME_PATTERN
		End Sub

		''' <summary>
		''' Executes this action. Reports that the pattern has been deprecated.
		''' </summary>
		''' <param name="param">Cue parameter for this action.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' Nothing is changed. The reply is a failure with the explanation text in Message.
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

			' A numeric first argument is still required even though Execute never reads it.
			Return oscMsg.IsNumericArgument(0)
		End Function

	End Class
End Namespace
