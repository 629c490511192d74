' Sets the position value of a motor's spike, obtained through GetSpike, from a numeric first OSC
' argument, and returns that value as the response data.
Namespace InputTriggers.Actions

    Public Class SetMotorSpikePositionAction
        Inherits BaseMotorSpikeAction

        Public Sub New(stagehandManager As IStagehandManager)
            MyBase.New(stagehandManager)
            _oscAddressPattern = OSCAddressDictionary.MOTOR_SPIKE_POSITION_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim spike = GetSpike(param)

            spike.Value = DirectCast(param, ActionData).Data

            ' The reply echoes spike.Value read after assignment, so the caller sees the stored
            ' number rather than its own argument.
            Return New Responses.OSCResponseMessage(True, "") With {.Data = spike.Value}
        End Function

        Protected Overrides Function CheckOSCArguments(oscMsg As OpenSoundControl.Message) As Boolean
            Return oscMsg.IsNumericArgument(0)
        End Function

    End Class

End Namespace
