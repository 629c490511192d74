' Base for OSC actions that target a cue. It reads the cue number from the message's first
' argument and lets the action run only when the cue manager holds a cue with a matching number.
Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace InputTriggers.Actions
	Public MustInherit Class BaseCueAction
		Inherits BaseOSCAction

		Protected ReadOnly _cueProvider As ICueManager
		Public Sub New(cueProvider As ICueManager)
			Me._cueProvider = cueProvider
		End Sub

		Public Overrides Function CanExecute(param As Object) As Boolean
			If Not MyBase.CanExecute(param) Then Return False

			Dim actionData As ActionData = TryCast(param, ActionData)
			If actionData Is Nothing Then Return False
			If Double.IsNaN(actionData.CueNumber) Then Return False

			' GetCue uses the same comparison and tolerance, so a message that passes this check
			' also finds its cue there.
			Return Me._cueProvider.Cues.Any(Function(c) Doubles.AreEqual(c.CueNumber, actionData.CueNumber, 0.001))
		End Function

		Protected Function GetCue(ByVal actionData As ActionData) As Cue
			Return Me._cueProvider.Cues.FirstOrDefault(Function(c) Doubles.AreEqual(c.CueNumber, actionData.CueNumber, 0.001))
		End Function

		Protected Overrides Function PackOSCActionData(msg As Message) As ActionData
			' Cue number --> Message Argument [0], convert to double
			Dim numArg As Double = Double.NaN

			'Pack the cue number argument, if applicable
			If msg.IsNumericArgument(0) Then
				' A failed TryParse writes 0, not NaN, so only a non-numeric first argument yields
				' NaN, which CanExecute then rejects.
				System.Double.TryParse(msg.Arguments(0).Data.ToString(), numArg)
			End If

			Return New ActionData(msg.GetContainer(2), "", "", "", numArg, "")
		End Function
	End Class
End Namespace
