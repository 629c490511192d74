Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace InputTriggers.Actions
	Public Class ReadMotorMovementAccelRampTimeAction
		Inherits BaseMotorMovementAction

		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)
			MyBase.New(cueProvider, stagehandProvider)
			' The inherited HandleOSC tests incoming addresses against this pattern only after the
			' argument check passes, and by default that check requires zero arguments.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_ACCEL_RAMP_TIME_PATTERN
		End Sub

		''' <summary>
		''' When reached through HandleOSC, this runs only after CanExecute passes, and param is the
		''' ActionData built by PackOSCActionData.
		''' </summary>
		Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
			' Reads AccelRampTime from the movement returned by GetMotorMove. The response is
			' always marked successful.
			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			Return New Responses.OSCResponseMessage(True, "") With {.Data = motorMove.AccelRampTime}
		End Function
	End Class
End Namespace
