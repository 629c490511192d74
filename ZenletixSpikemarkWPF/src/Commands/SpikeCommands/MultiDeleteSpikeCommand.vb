' Deletes each child spike of an aggregate spike by passing it to a private DeleteSpikeCommand
' built over the same stagehand list. The command can run only when the base selection check
' passes and the parameter is an AggregateSpike.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Movements
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.SpikeCommands
Public Class MultiDeleteSpikeCommand
    Inherits BaseMultiMotorSpikeCommand

    Private ReadOnly _deleteCommand As DeleteSpikeCommand
    Sub New(authProvider As IAuthorizationProvider, selectionManager As ViewModels.IStagehandSelectionManager, stagehandSource As IList(Of StagehandVM))
        MyBase.New(authProvider, selectionManager)
        _deleteCommand = New DeleteSpikeCommand(stagehandSource)
    End Sub

	''' <summary>
	''' Both conditions must hold, so any other parameter type returns False even with motors
	''' selected.
	''' </summary>
	Public Overrides Function CanExecute(parameter As Object) As Boolean
        If Not MyBase.CanExecute(parameter) Then
            Return False
		ElseIf Not TypeOf parameter Is Models.AggregateSpike Then
			Return False
		Else
			Return True
        End If
	End Function

	Public Overrides Sub Execute(parameter As Object)
		Dim aggSpike = DirectCast(parameter, Models.AggregateSpike)
		For Each spike In aggSpike.ChildSpikes()
			' Children whose owner is not found are skipped rather than failing the whole delete.
			If _deleteCommand.CanExecute(spike) Then
				_deleteCommand.Execute(spike)
			End If
		Next

		ActivityLog.LogInfo("Multi Delete Spike Command", "Executed")
	End Sub
End Class
End Namespace
