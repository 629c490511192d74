Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses
Imports ZENLETIX.Logging

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that sets the position of a motor movement.
	''' </summary>
	Public Class SetMotorMovementPositionAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			
			' This is shared with ReadMotorMovementPositionAction. The numeric first argument is
			' what this action adds.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_POSITION_PATTERN
		End Sub

		''' <summary>
		''' Sets the motor movement's position.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement and new value.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' The old value is captured before Position is replaced, for the log line.
			Dim orig As Double = motorMove.Position.Value

			' Replaces the whole Position spike with a new unnamed one. The old spike's Factor and
			' Offset stay with the old object.
			motorMove.Position = New Spike("", DirectCast(param, ActionData).Data)

			ActivityLog.LogTrace("OSC Input Trigger", $"Changed {motorMove} position from {orig} to {motorMove.Position.Value}")

			' Reports the Value of the newly created spike.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Position.Value}
		End Function

		''' <summary>
		''' Checks the message to make sure it has a numeric parameter.
		''' </summary>
		''' <param name="oscMsg">Message to check.</param>
		''' <returns>
		''' True if the first message argument is numeric.
		''' </returns>
		Protected Overrides Function CheckOSCArguments(oscMsg As Message) As Boolean

			' Without a numeric first argument, Data would be NaN and become the new position.
			Return oscMsg.IsNumericArgument(0)
		End Function

	End Class
End Namespace
