Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace InputTriggers.Actions
    ''' <summary>
    ''' Writes a new AccelRampTime to a motor movement found by GetMotorMove and reports the value
    ''' that was stored.
    ''' </summary>
    Public Class SetMotorMovementAccelRampTimeAction
        Inherits BaseMotorMovementAction

        Sub New(ByVal cueProvider As ICueManager, stagehandProvider As IStagehandManager)
            MyBase.New(cueProvider, stagehandProvider)
            _oscAddressPattern = OSCAddressDictionary.MOTOR_MOVE_ACCEL_RAMP_TIME_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim move = GetMotorMove(CType(param, ActionData))
            Dim value = CType(param, ActionData).Data
            ' NaN comes from a missing or non-numeric argument in PackOSCActionData. NaN and
            ' infinities are rejected before anything changes.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return New Responses.OSCResponseMessage(False, "")
            ' The previous value is kept only for the trace log entry.
            Dim orig = move.AccelRampTime
            move.AccelRampTime = CType(param, ActionData).Data
            ActivityLog.LogTrace("OSC Input Trigger", $"Changed {move} acceleration ramp from {orig} to {move.AccelRampTime}")
            ' Data is read back from the property after the assignment, so the reply shows what
            ' the movement actually holds.
            Return New Responses.OSCResponseMessage(True, "") With {.Data = move.AccelRampTime}
        End Function

        Protected Overrides Function CheckOSCArguments(oscMsg As Message) As Boolean
            ' Accepts only messages whose first argument is numeric.
            Return oscMsg.IsNumericArgument(0)
        End Function
    End Class
End Namespace
