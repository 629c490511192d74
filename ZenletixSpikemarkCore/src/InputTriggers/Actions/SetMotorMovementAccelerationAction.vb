Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses
Imports ZENLETIX.Logging

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that sets the acceleration of a motor movement.
	''' </summary>
	Public Class SetMotorMovementAccelerationAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			
			' This is shared with ReadMotorMovementAccelerationAction. The numeric first argument
			' is what this action adds.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_ACCELERATION_PATTERN
		End Sub

		''' <summary>
		''' Sets the motor movement's acceleration.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement and new value.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' The old value is captured before the write, so the log can show both values.
			Dim orig As Double = motorMove.Acceleration

			' CheckOSCArguments ensures a numeric first argument, so Data is not NaN for lack of a
			' value. No range check is made here.
			motorMove.Acceleration = DirectCast(param, ActionData).Data

			ActivityLog.LogTrace("OSC Input Trigger", $"Changed {motorMove} acceleration from {orig} to {motorMove.Acceleration}")

			' The reply reads the property back, so the sender sees whatever value the movement
			' stored.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Acceleration}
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
