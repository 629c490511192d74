Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Motors
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the factor of a motor's spike.
	''' </summary>
	Public Class ReadMotorSpikeFactorAction

		Inherits BaseMotorSpikeAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="stagehandManager">IStagehandManager object to provide application state.</param>
		Public Sub New(stagehandManager As IStagehandManager)

			MyBase.New(stagehandManager)
			
			' Address container 2 names the motor and container 4 the spike.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_SPIKE_FACTOR_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor's spike factor.
		''' </summary>
		''' <param name="param">ActionData naming the motor and spike to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' BaseMotorSpikeAction.CanExecute confirms the spike exists. Without that check,
			' GetSpike may return Nothing.
			Dim spike As Spike = Me.GetSpike(DirectCast(param, ActionData))

			' Reads Factor only; any number sent with the message is not applied.
			Return New OSCResponseMessage(True) With {.Data = spike.Factor}
		End Function

	End Class
End Namespace
