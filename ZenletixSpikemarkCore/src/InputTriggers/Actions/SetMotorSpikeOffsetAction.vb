' Sets the offset of a motor's spike, obtained through GetSpike, from a message whose first OSC
' argument must be numeric, and replies with the stored offset.
Namespace InputTriggers.Actions

    Public Class SetMotorSpikeOffsetAction
        Inherits BaseMotorSpikeAction

        Public Sub New(stagehandManager As IStagehandManager)
            MyBase.New(stagehandManager)
            _oscAddressPattern = OSCAddressDictionary.MOTOR_SPIKE_OFFSET_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim spike = GetSpike(param)

            ' Only the spike's Offset changes; its Value and Factor are set by sibling actions in
            ' the same chain.
            spike.Offset = DirectCast(param, ActionData).Data

            Return New Responses.OSCResponseMessage(True, "") With {.Data = spike.Offset}
        End Function

        Protected Overrides Function CheckOSCArguments(oscMsg As OpenSoundControl.Message) As Boolean
            Return oscMsg.IsNumericArgument(0)
        End Function

    End Class

End Namespace
