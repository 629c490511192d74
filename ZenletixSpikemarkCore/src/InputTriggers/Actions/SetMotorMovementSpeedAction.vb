Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses
Imports ZENLETIX.Logging

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that sets the speed of a motor movement.
	''' </summary>
	Public Class SetMotorMovementSpeedAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_SPEED_PATTERN
		End Sub

		''' <summary>
		''' Sets the motor's speed.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement and new value.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' Only the numeric first argument supplies Data.
			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' The old value is captured before the write, so the log can show both values.
			Dim orig As Double = motorMove.Speed

			' The value is written as sent; no limit is applied here.
			motorMove.Speed = DirectCast(param, ActionData).Data

			ActivityLog.LogTrace("OSC Input Trigger", $"Changed {motorMove} speed from {orig} to {motorMove.Speed}")

			' Reports the speed read back after the write.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Speed}
		End Function

		''' <summary>
		''' Checks the message to make sure it has a numeric parameter.
		''' </summary>
		''' <param name="oscMsg">Message to check.</param>
		''' <returns>
		''' True if the first message argument is numeric.
		''' </returns>
		Protected Overrides Function CheckOSCArguments(oscMsg As Message) As Boolean

			Return oscMsg.IsNumericArgument(0)
		End Function
	End Class
End Namespace
