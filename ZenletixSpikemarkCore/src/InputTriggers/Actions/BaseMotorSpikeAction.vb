Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Spikes

Namespace InputTriggers.Actions
	''' <summary>
	''' Base class for all action that are triggered by OSC messages with a motor and spike.
	''' </summary>
	Public MustInherit Class BaseMotorSpikeAction

		Inherits BaseMotorAction

		''' <summary>
		''' Constant instance to get context.
		''' </summary>
		''' <param name="stagehandProvider">IStagehandManager instance.</param>
		Public Sub New(stagehandProvider As IStagehandManager)

			MyBase.New(stagehandProvider)
		End Sub

		''' <summary>
		''' Checks to see if the action can be performed on the object associated with the parameter.
		''' </summary>
		''' <param name="param">Object with information on how to find object to check.</param>
		''' <returns>
		''' True if the referenced motor is ready and there is a spike to find.
		''' </returns>
		Public Overrides Function CanExecute(param As Object) As Boolean

			' check the base conditions first
			If MyBase.CanExecute(param) = False Then Return False

			' the base conditions ensure an ActionData object naming an existing motor
			Dim data As ActionData = DirectCast(param, ActionData)

			' find the motor
			Dim motor As Motor = Me.GetMotor(data)

			' motor doesn't have any spikes so don't bother
			If motor.Spikes.Count < 1 Then Return False

			' try to find the spike
			Return (From s In motor.Spikes Where s.Name = data.SpikeName).FirstOrDefault IsNot Nothing
		End Function

		''' <summary>
		''' Returns the Spike object associated with the action
		''' if it doesn't exist null is returned.
		''' </summary>
		''' <param name="actionData">ActionData object that desribes what spike we want.</param>
		''' <returns>
		''' Spike object otherwise null.
		''' </returns>
		Protected Function GetSpike(actionData As ActionData) As Spike

			' Returns the first spike whose name exactly equals the cleaned SpikeName, so later
			' spikes with the same name are never reached. This expects a motor with the name to
			' exist, which CanExecute checks first.
			Return (From s In Me.GetMotor(actionData).Spikes Where s.Name = actionData.SpikeName).FirstOrDefault
		End Function

		''' <summary>
		''' Creates an ActionData object from an address pattern and parameter list.
		''' </summary>
		''' <param name="msg">Message containing address pattern and data.</param>
		''' <returns>
		''' ActionData object containing address pattern and parameter list.
		''' </returns>
		Protected Overrides Function PackOSCActionData(msg As Message) As ActionData

			' try to get data from message
			Dim data As Double = Double.NaN

			' Address container 2 holds the motor name and container 4 the spike name. Only a
			' numeric first argument is read; otherwise Data stays NaN.
			If msg.IsNumericArgument(0) = True Then

				' The value is parsed from the argument's string form. If that text does not
				' parse, TryParse leaves zero here, not NaN.
				Double.TryParse(msg.Arguments(0).Data.ToString, data)
			End If

			' pack an ActionData object with motor, spike and data information
			Return New ActionData("", msg.GetContainer(2), "", "", data, msg.GetContainer(4))
		End Function
	End Class
End Namespace
