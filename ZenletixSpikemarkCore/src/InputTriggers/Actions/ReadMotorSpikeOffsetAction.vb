Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Motors
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the offset of a motor's spike.
	''' </summary>
	Public Class ReadMotorSpikeOffsetAction

		Inherits BaseMotorSpikeAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="stagehandManager">IStagehandManager object to provide application state.</param>
		Public Sub New(stagehandManager As IStagehandManager)

			MyBase.New(stagehandManager)
			
			' The motor name comes from container 2 and the spike name from container 4.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_SPIKE_OFFSET_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor's spike offset.
		''' </summary>
		''' <param name="param">ActionData naming the motor and spike to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' After CanExecute, both the motor and the named spike are known to exist.
			Dim spike As Spike = Me.GetSpike(DirectCast(param, ActionData))

			' Reads Offset only; the spike is left unchanged.
			Return New OSCResponseMessage(True) With {.Data = spike.Offset}
		End Function

	End Class
End Namespace
