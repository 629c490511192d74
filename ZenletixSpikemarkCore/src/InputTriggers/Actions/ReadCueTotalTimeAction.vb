Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Cues
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Deprecated command that returned the total time for a cue.
	''' </summary>
	Public Class ReadCueTotalTimeAction

		Inherits BaseCueAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager)

			MyBase.New(cueProvider)
			
			' The old total-time address is still answered, so senders get an explanation of why
			' nothing happened.
			Me._oscAddressPattern = OSCAddressDictionary.OLD_CUE_TOTAL_TIME_PATTERN
		End Sub

		''' <summary>
		''' Executes this action. Reports that the pattern has been deprecated.
		''' </summary>
		''' <param name="param">Cue parameter for this action.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' No cue is read. The reply is a failure, and its explanation text is set through
			' Message.
			Return New OSCResponseMessage(False, "") _
					 With {.Message = "This pattern has been deprecated in Spikemark v6 check the docs for the new one."}
		End Function

	End Class
End Namespace
