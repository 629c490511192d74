Namespace InputTriggers.Actions
	''' <summary>
	''' Base for actions that address one sequence step. The chain runs from cue number, to the
	''' PlaybackGoTrigger with the given playback number, to the step with the given step number.
	''' </summary>
	Public MustInherit Class BaseSequenceStepAction
		Inherits BaseCueAction

		Public Sub New(cueProvider As ICueManager)
			MyBase.New(cueProvider)
		End Sub

		Public Overrides Function CanExecute(param As Object) As Boolean
			If Not MyBase.CanExecute(param) Then Return False

			Dim actionData As ActionData = TryCast(param, ActionData)
			If actionData Is Nothing Then Return False

			' Look for the cue
			Dim cue As Cue = Me.GetCue(actionData)
			If cue Is Nothing Then Return False

			' Should be only one PlaybackGoTrigger
			Dim playbackNum As Integer = CInt(actionData.PlaybackNumber)
			' CInt rounds to nearest with halves to even, so 2.4 and 2.5 both select playback 2.
			' If several triggers match, the first child wins.
			Dim pbGoTrigger = cue.GetChildrenOfType(Of Triggers.PlaybackGoTrigger)().FirstOrDefault(Function(pbTrigger) pbTrigger.Playback.Number = playbackNum)
			If pbGoTrigger Is Nothing Then Return False

			Dim stepNum As Integer = CInt(actionData.StepNumber)
			Return pbGoTrigger.GetChildrenOfType(Of SequenceStep).Any(Function(s) s.StepNumber = stepNum)
		End Function

		''' <summary>
		''' Repeats the CanExecute lookup and returns Nothing at the first missing link: cue,
		''' trigger or step.
		''' </summary>
		Protected Function GetStep(actionData As ActionData) As SequenceStep
			' Now return whether or not the step actually exists
			Dim cue As Cue = Me.GetCue(actionData)
			If cue Is Nothing Then Return Nothing

			'Do we already have a sequence step for this playback?
			Dim playbackNum As Integer = CInt(actionData.PlaybackNumber)
			Dim pbTrigger As Triggers.PlaybackGoTrigger = cue.GetChildrenOfType(Of Triggers.PlaybackGoTrigger)().FirstOrDefault(Function(pbTrig) pbTrig.Playback.Number = playbackNum)
			If pbTrigger Is Nothing Then Return Nothing
			Dim stepNum As Integer = CInt(actionData.StepNumber)
			Return pbTrigger.GetChildrenOfType(Of SequenceStep).FirstOrDefault(Function(s) s.StepNumber = stepNum)
		End Function
		''' <summary>
		''' Address containers 2, 4 and 6 fill the first, third and fourth ActionData values, and
		''' argument 0 becomes the number.
		''' </summary>
		Protected Overrides Function PackOSCActionData(msg As OpenSoundControl.Message) As ActionData
			'ACTION DATA CONVERSION:
			'Cue number --> Message Argument [0], convert to double
			'Playback number --> Message Address [2], convert to double
			'Step number --> Address [5]
			'Wheel number --> Address [7]


			'Pack the cue number argument, if applicable
			Dim numArg As Double = Double.NaN
			If msg.IsNumericArgument(0) Then
				' Double.TryParse writes 0 on failure, so an unparsable argument yields 0, not
				' NaN. Parsing uses the current culture.
				System.Double.TryParse(msg.Arguments(0).Data.ToString(), numArg)
			End If

			Return New ActionData(msg.GetContainer(2), "", msg.GetContainer(4), msg.GetContainer(6), numArg, "")
		End Function
	End Class
End Namespace
