Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace InputTriggers.Actions
    ''' <summary>
    ''' Reports the Deceleration of a sequence step, which GetStep from BaseSequenceStepAction
    ''' finds.
    ''' </summary>
    Public Class ReadSequenceStepDecelerationAction
        Inherits BaseSequenceStepAction

        Sub New(ByVal cueProvider As ICueManager)
            MyBase.New(cueProvider)
            ' SetSequenceStepDecelerationAction uses the same pattern constant and adds a
            ' numeric-argument check in CheckOSCArguments.
            _oscAddressPattern = OSCAddressDictionary.SEQUENCE_STEP_DECELERATION_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim [step] = GetStep(CType(param, ActionData))
            ' If no step is found, the action returns a failure response with no Data instead of
            ' throwing.
            If [step] Is Nothing Then Return New Responses.OSCResponseMessage(False, "")
            Return New Responses.OSCResponseMessage(True, "") With {.Data = [step].Deceleration}
        End Function

        Protected Overrides Function PackOSCActionData(msg As Message) As ActionData
            'AUDIO/../CUE/n/PB/t/STEP/m/SPEED/
            Dim data As Double = Double.NaN
            If msg.IsNumericArgument(0) Then
                ' Data stays NaN if the first argument is missing or not numeric. A failed
                ' TryParse sets it to 0.
                Double.TryParse(msg.Arguments(0).Data.ToString, data)
            End If
            ' The second argument is empty because no motor is addressed. Containers 2, 4 and 6
            ' supply the cue, playback and step fields.
            Return New ActionData(msg.GetContainer(2), "", msg.GetContainer(4), msg.GetContainer(6), data, "")
        End Function
    End Class
End Namespace
