Namespace InputTriggers.Actions
	''' <summary>
	''' Deprecated command that triggered a cue to run.
	''' </summary>
	Public Class RunCueAction

		Inherits BaseCueAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager)

			MyBase.New(cueProvider)

			' The old run-cue address is still answered, so senders learn why no cue ran.
			Me._oscAddressPattern = OSCAddressDictionary.OLD_RUN_CUE_PATTERN
		End Sub

		''' <summary>
		''' This pattern has been deprecated in Spikemark v6.
		''' </summary>
		''' <param name="param">N/A.</param>
		''' <returns>
		''' N/A.
		''' </returns>
		Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage

			' No cue is run. The reply always reports failure and puts the explanation text in
			' Message.
			Return New Responses.OSCResponseMessage(False, "") _
					 With {.Message = "This pattern has been deprecated in Spikemark v6 check the docs for the new one."}
		End Function
	End Class
End Namespace
