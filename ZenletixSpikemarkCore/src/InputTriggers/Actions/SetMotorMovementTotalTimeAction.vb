' Sets the total time of a motor movement resolved through GetMotorMove, after CheckOSCArguments
' has required a numeric first argument, and returns the resulting TotalTime as the response data.
Namespace InputTriggers.Actions

    Public Class SetMotorMovementTotalTimeAction
        Inherits BaseMotorMovementAction

        Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)
            MyBase.New(cueProvider, stagehandProvider)
            _oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_TOTAL_TIME_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim movement = GetMotorMove(param)
            ' The numeric Data is assigned directly; this method does no range check, so a zero or
            ' negative time reaches the movement's setter unchanged.
            movement.TotalTime = DirectCast(param, ActionData).Data
            Return New Responses.OSCResponseMessage(True, "") With {.Data = movement.TotalTime}
        End Function

        Protected Overrides Function CheckOSCArguments(oscMsg As OpenSoundControl.Message) As Boolean
            Return oscMsg.IsNumericArgument(0)
        End Function

    End Class

End Namespace
