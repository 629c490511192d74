Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace InputTriggers.Actions
    ''' <summary>
    ''' Soft-stops the playback named in the message.
    ''' </summary>
    Public Class StopPlaybackAction
        Inherits BasePlaybackAction

        Sub New(ByVal pbManager As IPlaybackManager)
            MyBase.New(pbManager)
            _oscAddressPattern = OSCAddressDictionary.STOP_PLAYBACK_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim pb = GetPlayback(CType(param, ActionData))
            ' If the playback is missing, the failure response carries the message "Playback not
            ' found".
            If pb Is Nothing Then Return New Responses.OSCResponseMessage(False, "") With {.Message = "Playback not found"}
            ' Success is returned right after SoftStop, without polling the playback's state the
            ' way RunPlaybackAction does.
            pb.SoftStop()
            Return New Responses.OSCResponseMessage(True, "")
        End Function

    End Class
End Namespace
