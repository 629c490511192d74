Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace InputTriggers.Actions
    ''' <summary>
    ''' Writes a new DecelRampTime to a sequence step found by GetStep and reports the value that
    ''' was stored.
    ''' </summary>
    Public Class SetSequenceStepDecelRampTimeAction
        Inherits BaseSequenceStepAction

        Sub New(ByVal cueProvider As ICueManager)
            MyBase.New(cueProvider)
            _oscAddressPattern = OSCAddressDictionary.SEQUENCE_STEP_DECEL_RAMP_TIME_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim [step] = GetStep(CType(param, ActionData))
            ' If no step is found, the action returns a failure response before the value is
            ' checked.
            If [step] Is Nothing Then Return New Responses.OSCResponseMessage(False, "")
            Dim value = CType(param, ActionData).Data
            ' NaN means the argument was missing or not numeric. NaN and infinities are rejected
            ' before the step changes.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return New Responses.OSCResponseMessage(False, "")
            ' The previous value is kept only for the trace log entry.
            Dim orig = [step].DecelRampTime
            [step].DecelRampTime = CType(param, ActionData).Data
            ActivityLog.LogTrace("OSC Input Trigger", $"Changed {[step]} decel ramp time from {orig} to {[step].DecelRampTime}")
            ' Data is read back from the step after the assignment, so the reply shows what it
            ' actually holds.
            Return New Responses.OSCResponseMessage(True, "") With {.Data = [step].DecelRampTime}
        End Function

        Protected Overrides Function CheckOSCArguments(oscMsg As Message) As Boolean
            ' Accepts only messages whose first argument is numeric.
            Return oscMsg.IsNumericArgument(0)
        End Function
    End Class
End Namespace
