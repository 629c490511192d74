' Sets the factor of a motor's spike, obtained through GetSpike, once the first OSC argument has
' been checked to be numeric, and returns the spike's factor afterwards.
Namespace InputTriggers.Actions

    Public Class SetMotorSpikeFactorAction
        Inherits BaseMotorSpikeAction

        Public Sub New(stagehandManager As IStagehandManager)
            MyBase.New(stagehandManager)
            _oscAddressPattern = OSCAddressDictionary.MOTOR_SPIKE_FACTOR_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim spike = GetSpike(param)

            ' No Try surrounds this assignment, so a failing cast or setter propagates to the
            ' caller instead of producing a failure reply.
            spike.Factor = DirectCast(param, ActionData).Data

            Return New Responses.OSCResponseMessage(True, "") With {.Data = spike.Factor}
        End Function

        Protected Overrides Function CheckOSCArguments(oscMsg As OpenSoundControl.Message) As Boolean
            Return oscMsg.IsNumericArgument(0)
        End Function

    End Class

End Namespace
