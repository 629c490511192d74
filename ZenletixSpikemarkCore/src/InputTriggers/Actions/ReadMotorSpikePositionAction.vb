Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Motors
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the value of a motor's spike.
	''' </summary>
	Public Class ReadMotorSpikePositionAction

		Inherits BaseMotorSpikeAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="stagehandManager">IStagehandManager object to provide application state.</param>
		Public Sub New(stagehandManager As IStagehandManager)

			MyBase.New(stagehandManager)
			
			' The motor is named by container 2 and the spike by container 4.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_SPIKE_POSITION_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor's spike position.
		''' </summary>
		''' <param name="param">ActionData naming the motor and spike to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' This relies on CanExecute having found the spike, because GetSpike returns Nothing
			' for an unknown name.
			Dim spike As Spike = Me.GetSpike(DirectCast(param, ActionData))

			' Reads the spike's Value without changing it.
			Return New OSCResponseMessage(True) With {.Data = spike.Value}
		End Function

	End Class
End Namespace
