Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses
Imports ZENLETIX.Logging

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that sets the position of a motor movement from a value and a scale.
	''' </summary>
	Public Class SetMotorMovementScaledPositionAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_SCALE_POSITION_PATTERN
		End Sub

		''' <summary>
		''' Sets the motor movement's position.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement and new value.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' Data already holds the product of the two arguments packed below.
			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			Dim orig As Double = motorMove.Position.Value

			' The whole spike is replaced with a new unnamed one, as in
			' SetMotorMovementPositionAction.
			motorMove.Position = New Spike("", DirectCast(param, ActionData).Data)

			ActivityLog.LogTrace("OSC Input Trigger", $"Changed {motorMove} position from {orig} to {motorMove.Position.Value}")

			' Reports the scaled value that was stored, not the raw first argument.
			Return New OSCResponseMessage(True) With {.Data = motorMove.Position.Value}
		End Function

		''' <summary>
		''' Checks the message to make sure it has two numeric parameters.
		''' </summary>
		''' <param name="oscMsg">Message to check.</param>
		''' <returns>
		''' True if the first two message arguments are numeric.
		''' </returns>
		Protected Overrides Function CheckOSCArguments(oscMsg As Message) As Boolean

			' add additional argument checks
			If oscMsg.IsNumericArgument(0) = False Then Return False
			' Both arguments are multiplied together, so a non-numeric second argument is rejected
			' here, before packing.
			If oscMsg.IsNumericArgument(1) = False Then Return False

			' Any extra arguments beyond the first two are ignored.
			Return True
		End Function

		''' <summary>
		''' Packs position data based on the first argument with the second argument used to scale it.
		''' </summary>
		''' <param name="msg">The OSC message that will call this action.</param>
		''' <returns>
		''' ActionData object holding the scaled position.
		''' </returns>
		Protected Overrides Function PackOSCActionData(msg As Message) As ActionData

			' get position data
			Dim position As Double

			' A string form that fails to parse leaves zero, which makes the packed position zero.
			Double.TryParse(msg.Arguments(0).Data.ToString, position)

			' get scaling data
			Dim scale As Double

			' Address containers give cue 2, playback 4, step 6 and motor 8. For example,
			' arguments 0.5 and 200 pack a Data of 100.
			Double.TryParse(msg.Arguments(1).Data.ToString, scale)

			' pack an ActionData object with position information
			Return New ActionData(msg.GetContainer(2), msg.GetContainer(8), msg.GetContainer(4), msg.GetContainer(6), position * scale)
		End Function
	End Class
End Namespace
