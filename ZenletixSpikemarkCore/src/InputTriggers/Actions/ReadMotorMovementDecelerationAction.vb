Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace InputTriggers.Actions
    ''' <summary>
    ''' Reports the Deceleration of a motor movement, using the lookup inherited from
    ''' BaseMotorMovementAction.
    ''' </summary>
    Public Class ReadMotorMovementDecelerationAction
        Inherits BaseMotorMovementAction

        Sub New(ByVal cueProvider As ICueManager, stagehandProvider As IStagehandManager)
            MyBase.New(cueProvider, stagehandProvider)
            ' SetMotorMovementDecelerationAction assigns the same pattern constant. Only that
            ' setter overrides CheckOSCArguments to require a numeric first argument.
            _oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_DECELERATION_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim move = GetMotorMove(CType(param, ActionData))
            ' The success response carries the movement's current value in Data.
            Return New Responses.OSCResponseMessage(True, "") With {.Data = move.Deceleration}
        End Function

    End Class
End Namespace
