Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Devices
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses
Imports ZENLETIX.Logging

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that resets a motor's drive.
	''' </summary>
	Public Class ResetMotorDriveAction

		Inherits BaseMotorAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="stagehandManager">IStagehandManager object to provide application state.</param>
		Public Sub New(stagehandManager As IStagehandManager)

			MyBase.New(stagehandManager)
			
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_RESET_DRIVE_PATTERN
		End Sub

		''' <summary>
		''' Resets the drive of the referenced motor.
		''' </summary>
		''' <param name="param">ActionData naming the motor whose drive is reset.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' After CanExecute, the motor exists; only the drive call below can fail.
			Dim motor As Motor = Me.GetMotor(DirectCast(param, ActionData))

			Try

				' Logged before the reset, so the entry appears even when the reset fails.
				ActivityLog.LogInfo("Reset Drive OSC", "Resetting drive")

				' Any exception from the drive becomes a failure reply instead of propagating to
				' the message handler.
				motor.Drive.Reset()
			Catch ex As Exception

				' The reply carries a fixed text; the exception's details are not included.
				Return New OSCResponseMessage(False, "Failed to reset drive")
			End Try

			Return New OSCResponseMessage(True)
		End Function

	End Class
End Namespace
