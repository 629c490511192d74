Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.QuickCue

Namespace ViewModels.QuickCue
	''' <summary>
	''' Handler shown when nothing is selected. Quick cueing is disabled and no cue manager is ever
	''' created.
	''' </summary>
	Public Class EmptyQuickCueViewModel
		Inherits BaseMotorQuickCueViewModel

		Public Sub New(softStop As Commands.CueCommands.SoftStopCommand, cueExecutionManager As CueExecutionManager)
			MyBase.New(softStop, cueExecutionManager)

			Me.QuickCueEnabled = False
			Me.Message = "Select something to move!"
		End Sub

		Public Overrides Sub LoadQuickCue()
            ' nothing to load (not even a cuemanager)
        End Sub


		Public Overrides Sub RunQuickCue()
            ' nothing to run (not even a cuemanager)
        End Sub


		Public Overrides Sub UnloadQuickCue()
            ' nothing to unload (not even a cuemanager)
        End Sub

        Public Overrides Sub EndQuickCue()
            ' nothing to end (not even a cuemanager)
        End Sub


		Public Overrides Function HandleQuickCue(sender As Object, previousHandler As QuickCueViewModel, stagehandsToMove As IdentityStagehandList) As QuickCueViewModel
			' An empty selection ends whatever the previous handler was running and makes this the
			' active handler.
			If stagehandsToMove.IsEmpty Then
				previousHandler.EndQuickCue()
				Return Me

			ElseIf Me.NextResponder IsNot Nothing Then
				Return Me.NextResponder.HandleQuickCue(sender, previousHandler, stagehandsToMove)

			Else
				' Nothing means no handler in the chain accepted the selection.
				Return Nothing

			End If
		End Function

	End Class
End Namespace
