' Acts as a global stop: whatever the message holds, every stagehand and then every cue receives a
' soft stop, and a success response follows.
Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace InputTriggers.Actions

    Public Class StopCueAction
        Inherits BaseOSCAction

        Private ReadOnly _stagehandProvider As IStagehandManager
        Private ReadOnly _cueProvider As ICueManager

        Public Sub New(stagehandProvider As IStagehandManager, cueProvider As ICueManager)
            _stagehandProvider = stagehandProvider
            _cueProvider = cueProvider
            _oscAddressPattern = OSCAddressDictionary.STOP_CUE_PATTERN
        End Sub

        Public Overrides Function CanHandleOSC(oscMsg As Message) As Boolean
            ' The two stop address strings are matched exactly before the inherited pattern match
            ' runs, so either bare address is accepted.
            If oscMsg.AddressString = OSCAddressDictionary.STOP_CUE_STRING OrElse
                oscMsg.AddressString = OSCAddressDictionary.STOP_STRING Then
                Return True
            End If

            Return MyBase.CanHandleOSC(oscMsg)
        End Function

        Public Overrides Function CanExecute(param As Object) As Boolean
            ' Always allowed, because the stop needs no target lookup that could fail.
            Return True
        End Function

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            ' ToList copies each collection before iterating, so a stop that changes Stagehands or
            ' Cues does not break the loop; stagehands are stopped before cues.
            For Each sh In _stagehandProvider.Stagehands.ToList
                sh.SoftStop()
            Next
            For Each cue In _cueProvider.Cues.ToList
                cue.SoftStop()
            Next
            Return New Responses.OSCResponseMessage(True, "")
        End Function

        Protected Overrides Function PackOSCActionData(msg As Message) As ActionData
            ' The message content is ignored; the ActionData holds empty strings and NaN because
            ' Execute reads none of it.
            Return New ActionData("", "", "", "", Double.NaN, "")
        End Function
    End Class

End Namespace
