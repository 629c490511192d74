' Handles selections that mix groups and motors by building a QuickGroupsAndMotorsCueManager. Any
' other selection is passed to the next responder, or Nothing is returned at the end of the chain.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.QuickCue

Namespace ViewModels.QuickCue
	Public Class GroupsAndMotorsQuickCueViewModel
		Inherits BaseMotorQuickCueViewModel


		Public Sub New(softStop As Commands.CueCommands.SoftStopCommand, cueExecutionManager As CueExecutionManager)
			MyBase.New(softStop, cueExecutionManager)

		End Sub

		Public Overrides Function HandleQuickCue(sender As Object, previousHandler As QuickCueViewModel, stagehandsToMove As IdentityStagehandList) As QuickCueViewModel
			If stagehandsToMove.IsGroupsAndMotors Then
				' Previous values are read before the previous handler is ended, while its manager
				' has not yet been unloaded and destroyed.
				Me.GetPreviousValues(previousHandler)
				previousHandler.EndQuickCue()
				Me.CueManager = New QuickGroupsAndMotorsCueManager(stagehandsToMove, Me._cueExecutionManager)
				Me.SetDefaultValues()
				Return Me

			Else
				Me._previousPosition = 0
				Me._previousSpeed = 0
				Me._previousAcceleration = 0
				If Me.NextResponder IsNot Nothing Then
					Return Me.NextResponder.HandleQuickCue(sender, previousHandler, stagehandsToMove)
				Else
					Return Nothing
				End If

			End If
		End Function

	End Class
End Namespace
