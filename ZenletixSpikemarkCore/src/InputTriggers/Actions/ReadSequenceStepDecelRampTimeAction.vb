Imports Zenletix.SpikemarkCore.OpenSoundControl


Namespace InputTriggers.Actions
	Public Class ReadSequenceStepDecelRampTimeAction
		Inherits BaseSequenceStepAction


		Public Sub New(cueProvider As ICueManager)
			MyBase.New(cueProvider)
			Me._oscAddressPattern = OSCAddressDictionary.SEQUENCE_STEP_DECEL_RAMP_TIME_PATTERN
		End Sub

		''' <summary>
		''' Returns a failed response with no data if the step cannot be found.
		''' </summary>
		Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
			Dim actionData As ActionData = DirectCast(param, ActionData)
			Dim seqStep = Me.GetStep(actionData)
			If seqStep Is Nothing Then Return New Responses.OSCResponseMessage(False, "")

			'Publish the data in the address pointer
			Return New Responses.OSCResponseMessage(True, "") With {.Data = seqStep.DecelRampTime}
		End Function

		''' <summary>
		''' Uses the same mapping as BaseSequenceStepAction, so a change to that mapping must be
		''' made in both places.
		''' </summary>
		Protected Overrides Function PackOSCActionData(msg As Message) As ActionData
			'ACTION DATA CONVERSION:
			'Cue number --> Message Argument [0], convert to double
			'Playback number --> Message Address [2], convert to double
			'Step number --> Address [5]
			'Wheel number --> Address [7]

			'Pack the cue number argument, if applicable
			Dim numArg As Double = Double.NaN
			If msg.IsNumericArgument(0) Then
				' A failed parse leaves 0 rather than NaN.
				System.Double.TryParse(msg.Arguments(0).Data.ToString(), numArg)
			End If

			Return New ActionData(msg.GetContainer(2), "", msg.GetContainer(4), msg.GetContainer(6), numArg, "")
		End Function
	End Class
End Namespace
