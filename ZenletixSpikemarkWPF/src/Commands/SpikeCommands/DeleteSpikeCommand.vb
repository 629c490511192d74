' Deletes one spike, given as a SpikeVM, from whichever motor or motor group in the supplied
' stagehand list owns its backing spike. CanExecute and Execute both find the owner through
' GetStagehandFromSpike.
Imports System.Windows.Input
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Movements
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.SpikeCommands
Public Class DeleteSpikeCommand
	Implements ICommand

	Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

	Private ReadOnly _stagehandSource As IList(Of StagehandVM)
	Sub New(stagehandSource As IList(Of StagehandVM))
		_stagehandSource = stagehandSource
	End Sub

	Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
		Dim spike = TryCast(parameter, SpikeVM)
		If spike Is Nothing Then
			Return False
		ElseIf GetStagehandFromSpike(spike.BackingSpike) Is Nothing Then
			Return False
		Else
			Return True
		End If
	End Function

	Public Sub Execute(parameter As Object) Implements ICommand.Execute
		' A parameter that is not a SpikeVM throws here. The lookup yields Nothing when no
		' stagehand holds the spike, so callers must get True from CanExecute first.
		Dim spike = DirectCast(parameter, SpikeVM)
		Dim stagehand = GetStagehandFromSpike(spike.BackingSpike)
		spike.Name = ""
		stagehand.Spikes.Remove(spike.BackingSpike)
		ActivityLog.LogInfo("Delete Spike Command", "Executed")
	End Sub

	''' <summary>
	''' Searches motors before motor groups and returns the first owner found, or Nothing when
	''' neither holds the spike.
	''' </summary>
	Private Function GetStagehandFromSpike(spike As Spike) As Stagehand
		Dim singleMotor = (From motor In _stagehandSource.OfType(Of MotorVM)()
						   Where motor.BackingMotor.Spikes.Contains(spike)).Select(Function(motor) motor.BackingMotor).FirstOrDefault()

		If (singleMotor IsNot Nothing) Then
			Return singleMotor
		End If

		Dim motorGroup = (From motor In _stagehandSource.OfType(Of MotorGroupVM)()
						  Where motor.BackingMotorGroup.Spikes.Contains(spike)).Select(Function(motor) motor.BackingMotorGroup).FirstOrDefault()

		Return motorGroup
	End Function
End Class
End Namespace
