Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Cues
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Deprecated command that returned the ramp time for a cue.
	''' </summary>
	Public Class ReadCueRampTimeAction

		Inherits BaseCueAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager)

			MyBase.New(cueProvider)
			
			' The old address still gets a handler, so senders receive an explanatory failure
			' reply.
			Me._oscAddressPattern = OSCAddressDictionary.OLD_CUE_RAMP_TIME_PATTERN
		End Sub

		''' <summary>
		''' Executes this action. Reports that the pattern has been deprecated.
		''' </summary>
		''' <param name="param">Cue parameter for this action.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' Always fails without touching any cue. The text is set in Message because the
			' constructor is given an empty one.
			Return New OSCResponseMessage(False, "") _
					 With {.Message = "This pattern has been deprecated in Spikemark v6 check the docs for the new one."}
		End Function

	End Class
End Namespace
