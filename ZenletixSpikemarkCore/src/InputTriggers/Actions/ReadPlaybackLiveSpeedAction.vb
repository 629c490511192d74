' Answers an OSC query with a playback's live speed in the response's Data, or with a failed
' response saying the playback was not found.
Namespace InputTriggers.Actions
	Public Class ReadPlaybackLiveSpeedAction
		Inherits BasePlaybackAction

		Public Sub New(pbManager As IPlaybackManager)
			MyBase.New(pbManager)
			Me._oscAddressPattern = OSCAddressDictionary.PLAYBACK_LIVE_SPEED_PATTERN
		End Sub

		Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
			Dim response As Responses.IActionResponseMessage

			Dim pbk As Playback = Me.GetPlayback(DirectCast(param, ActionData))
			' Nothing occurs when Execute is called directly, without the CanExecute check that
			' HandleOSC applies first.
			If pbk Is Nothing Then
				response = New Responses.OSCResponseMessage(False, "") With {.Message = "Playback not found"}
			Else
				response = New Responses.OSCResponseMessage(True, "") With {.Data = pbk.Speed}
			End If

			Return response
		End Function
	End Class
End Namespace
