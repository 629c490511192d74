' Handles OSC messages that set the spike offset of a motor movement, which the base class finds
' through the cue and stagehand managers, and replies with the offset the movement then holds.
Namespace InputTriggers.Actions

    Public Class SetMotorMovementSpikeOffsetAction
        Inherits BaseMotorMovementAction

        Public Sub New(cueProvider As ICueManager, stagehandProvider As IStagehandManager)
            MyBase.New(cueProvider, stagehandProvider)
            _oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_SPIKE_OFFSET_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim movement = GetMotorMove(param)
            ' DirectCast requires param to be an ActionData; any other object throws
            ' InvalidCastException before the offset changes.
            movement.Position.Offset = DirectCast(param, ActionData).Data
            ' The reply reads the offset back after assignment, so it shows what the position
            ' object stores, not the raw argument.
            Return New Responses.OSCResponseMessage(True, "") With {.Data = movement.Position.Offset}
        End Function

        Protected Overrides Function CheckOSCArguments(oscMsg As OpenSoundControl.Message) As Boolean
            Return oscMsg.IsNumericArgument(0)
        End Function

    End Class

End Namespace
