Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
	''' <summary>
	''' Command that returns the total time of a motor movement.
	''' </summary>
	Public Class ReadMotorMovementTotalTimeAction

		Inherits BaseMotorMovementAction

		''' <summary>
		''' Constructor calls base constructor and sets this command's address pattern.
		''' </summary>
		''' <param name="cueProvider">ICueManager object to provide application state.</param>
		Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)

			MyBase.New(cueProvider, stagehandProvider)
			
			' Replaces the deprecated cue total-time read. The time is now reported per motor
			' movement.
			Me._oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_TOTAL_TIME_PATTERN
		End Sub

		''' <summary>
		''' Returns the motor movement's total time.
		''' </summary>
		''' <param name="param">ActionData describing the motor movement to read.</param>
		Public Overrides Function Execute(param As Object) As IActionResponseMessage

			' A param that is not an ActionData throws InvalidCastException at this cast.
			Dim motorMove As MotorMovement = Me.GetMotorMove(DirectCast(param, ActionData))

			' Only reads TotalTime; nothing about the movement is changed.
			Return New OSCResponseMessage(True) With {.Data = motorMove.TotalTime}
		End Function

	End Class
End Namespace
