' Base for OSC actions aimed at a playback. It packs container 2 of the message address and the
' numeric first argument into ActionData. It allows execution only when PlaybackNumber names a
' playback the playback manager holds.
Imports Zenletix.SpikemarkCore.InputTriggers.Actions

Namespace InputTriggers.Actions
	Public MustInherit Class BasePlaybackAction
		Inherits BaseOSCAction

		Protected ReadOnly _playbackManager As IPlaybackManager

		Public Sub New(pbManager As IPlaybackManager)
			Me._playbackManager = pbManager
		End Sub

		Public Overrides Function CanExecute(param As Object) As Boolean
			If Not MyBase.CanExecute(param) Then Return False

			Dim actionData As ActionData = TryCast(param, ActionData)
			If actionData Is Nothing Then Return False
			If Double.IsNaN(actionData.PlaybackNumber) Then Return False

			' CInt rounds to the nearest integer, with halves going to even, so 2.6 selects
			' playback 3 and 2.5 selects playback 2. A value outside the Integer range throws
			' OverflowException instead of returning False.
			Dim playbackNum As Integer = CInt(actionData.PlaybackNumber)
			Return Me._playbackManager.Playbacks.Any(Function(p) p.Number = playbackNum)
		End Function

		Protected Function GetPlayback(actionData As ActionData) As Playback
			' Look for the playback
			Dim playbackNum As Integer = CInt(actionData.PlaybackNumber)
			Return Me._playbackManager.Playbacks.FirstOrDefault(Function(p) p.Number = playbackNum)
		End Function

		Protected Overrides Function PackOSCActionData(msg As OpenSoundControl.Message) As ActionData
			' ACTION DATA CONVERSION:
			' Playback number -> Message Address [2], convert to double
			' Sequence Step ->  -> Message Argument [0], convert to double

			Dim tryValue As Double = Double.NaN

			'Pack the cue number argument, if applicable
			If msg.IsNumericArgument(0) Then
				System.Double.TryParse(msg.Arguments(0).Data.ToString(), tryValue)
			End If

			Return New ActionData("", "", msg.GetContainer(2), "", tryValue, "")
		End Function
	End Class
End Namespace
