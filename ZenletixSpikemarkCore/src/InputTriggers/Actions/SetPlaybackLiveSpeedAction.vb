Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace InputTriggers.Actions
    ''' <summary>
    ''' Changes the live Speed of a playback from an OSC message, rounding the incoming value to an
    ''' integer.
    ''' </summary>
    Public Class SetPlaybackLiveSpeedAction
        Inherits BasePlaybackAction

        Sub New(ByVal pbManager As IPlaybackManager)
            MyBase.New(pbManager)
            _oscAddressPattern = OSCAddressDictionary.PLAYBACK_LIVE_SPEED_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim pb = GetPlayback(CType(param, ActionData))
            Dim value = CType(param, ActionData).Data
            ' NaN and infinities are rejected here because CInt cannot convert them.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return New Responses.OSCResponseMessage(False, "")
            ' The previous value is kept only for the trace log entry.
            Dim orig = pb.Speed
            ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4. A finite value beyond
            ' the Integer range makes CInt throw OverflowException.
            pb.Speed = CInt(CType(param, ActionData).Data)
            ActivityLog.LogTrace("OSC Input Trigger", $"Changed playback {pb.Number}'s speed from {orig} to {pb.Speed}")
            ' Returns the rounded speed as stored, not the raw double that was sent.
            Return New Responses.OSCResponseMessage(True, "") With {.Data = pb.Speed}
        End Function

        Protected Overrides Function CheckOSCArguments(oscMsg As Message) As Boolean
            ' Accepts only messages whose first argument is numeric.
            Return oscMsg.IsNumericArgument(0)
        End Function
    End Class
End Namespace
