' Adds a new spike to each selected stagehand; whether it can run follows the base class selection
' rules.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore

Namespace Commands.SpikeCommands
Public Class MultiAddNewSpikeCommand
    Inherits BaseMultiMotorSpikeCommand

    Sub New(authProvider As IAuthorizationProvider, selectionManager As ViewModels.IStagehandSelectionManager)
        MyBase.New(authProvider, selectionManager)
    End Sub
    Public Overrides Sub Execute(parameter As Object)
		' Computed once, so every stagehand in one run shares the name.
		Dim newSpikeName = String.Format("Spike {0}", Date.Now.Ticks)
		If _selectionManager.SelectedStagehands.Count = 1 Then
            _selectionManager.SelectedStagehand.AddNewSpike(newSpikeName, Double.NaN)
		Else
			' Iterates a copy of the selection. Several stagehands get 0, where a single one gets
			' Double.NaN.
			For Each stagehand In _selectionManager.SelectedStagehands.ToList
				stagehand.AddNewSpike(newSpikeName, 0)
			Next
		End If

		ActivityLog.LogInfo("Multi Add Spike Command", "Executed")
	End Sub
End Class
End Namespace
