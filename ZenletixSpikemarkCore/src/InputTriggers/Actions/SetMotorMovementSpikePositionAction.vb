' Sets the spike position value of a motor movement located by GetMotorMove, accepting only
' messages whose first OSC argument is numeric, and echoes the stored value back in the response.
Namespace InputTriggers.Actions

    Public Class SetMotorMovementSpikePositionAction
        Inherits BaseMotorMovementAction

        Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)
            MyBase.New(cueProvider, stagehandProvider)
            _oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_SPIKE_POSITION_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim movement = GetMotorMove(param)
            ' Only Position.Value is written here; Offset on the same position object belongs to
            ' the separate spike-offset action and stays as it was.
            movement.Position.Value = DirectCast(param, ActionData).Data
            Return New Responses.OSCResponseMessage(True, "") With {.Data = movement.Position.Value}
        End Function

        Protected Overrides Function CheckOSCArguments(oscMsg As OpenSoundControl.Message) As Boolean
            Return oscMsg.IsNumericArgument(0)
        End Function
    End Class

End Namespace
