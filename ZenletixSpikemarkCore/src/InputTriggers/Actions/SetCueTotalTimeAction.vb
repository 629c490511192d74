Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Cues
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Deprecated command that set the total time for a cue.
	''' </summary>
	Public Class SetCueTotalTimeAction

		Inherits BaseCueAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager)

			MyBase.New(cueProvider)
			
			' ReadCueTotalTimeAction uses this same pattern; the numeric argument check below is
			' the visible difference.
			Me._oscAddressPattern = OSCAddressDictionary.OLD_CUE_TOTAL_TIME_PATTERN
		End Sub

		''' <summary>
		''' Executes this action. Reports that the pattern has been deprecated.
		''' </summary>
		''' <param name="param">Cue parameter for this action.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' No cue time is changed. The reply always reports failure.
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

			' The first argument must be numeric, although the value itself is never applied.
			Return oscMsg.IsNumericArgument(0)
		End Function

	End Class
End Namespace
