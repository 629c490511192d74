Imports Zenletix.SpikemarkCore

Namespace ViewModels.QuickCue
	''' <summary>
	''' Handler for selections flagged IsLockedPartialGroups. It disables quick cueing and only
	''' explains why.
	''' </summary>
	Public Class LockedQuickCueViewModel
		Inherits QuickCueViewModel

		Public Sub New()
			Me.QuickCueEnabled = False
			Me.Message = "Selected stagehands are not allowed " & vbCrLf & "to move without their full group."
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
			' Accepting ends the previous handler, so nothing keeps running behind a disabled
			' panel.
			If stagehandsToMove.IsLockedPartialGroups Then
				previousHandler.EndQuickCue()
				Return Me

			ElseIf Me.NextResponder IsNot Nothing Then
				Return Me.NextResponder.HandleQuickCue(sender, previousHandler, stagehandsToMove)

			Else
				Return Nothing

			End If
		End Function

	End Class
End Namespace
