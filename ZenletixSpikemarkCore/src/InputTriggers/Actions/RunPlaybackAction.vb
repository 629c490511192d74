Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Triggers

Namespace InputTriggers.Actions
    ''' <summary>
    ''' Loads a cue into the playback manager and starts one playback. It then waits briefly to
    ''' confirm that the playback's sequence actually started.
    ''' </summary>
    Public Class RunPlaybackAction
        Inherits BasePlaybackAction

        ''' <summary>
        ''' Kept here because the base constructor receives only the playback manager. It is used to
        ''' find the target cue.
        ''' </summary>
        Dim _cueProvider As ICueManager

        Sub New(ByVal pbManager As IPlaybackManager, cueProvider As ICueManager)
            MyBase.New(pbManager)
            _cueProvider = cueProvider
            _oscAddressPattern = OSCAddressDictionary.RUN_PLAYBACK_PATTERN
        End Sub

        Public Overrides Function Execute(param As Object) As Responses.IActionResponseMessage
            Dim pb = GetPlayback(CType(param, ActionData))
            If pb Is Nothing Then Return New Responses.OSCResponseMessage(False, "") With {.Message = "Playback not found"}
            ' Cue numbers are compared through Doubles.AreEqual with 0.001 rather than with exact
            ' equality.
            Dim targetCue = _cueProvider.Cues.FirstOrDefault(Function(c) Doubles.AreEqual(c.CueNumber, CType(param, ActionData).CueNumber, 0.001))
            If targetCue Is Nothing Then Return New Responses.OSCResponseMessage(False, "") With {.Message = "Cue not found"}
            ' The cue must hold a PlaybackGoTrigger for this exact playback instance. The wait
            ' loop below watches that trigger's Executee.
            Dim goTrigger = targetCue.Children.OfType(Of PlaybackGoTrigger).FirstOrDefault(Function(t) t.Playback Is pb)
            If goTrigger Is Nothing Then Return New Responses.OSCResponseMessage(False, "") With {.Message = "Playback not found in cue"}
            ' The cue is loaded before Go is called, with a 10 ms pause between the two calls.
            _playbackManager.LoadCue(targetCue)
            System.Threading.Thread.Sleep(10)
            pb.Go()
            Dim count As Integer = 0
            ' Polls every 10 ms for at most 100 rounds, about one second in total. It stops early
            ' once the Executee reports running or complete.
            Do While Not goTrigger.Executee.State.IsRunning And Not goTrigger.Executee.State.IsComplete And count < 100
                System.Threading.Thread.Sleep(10)
                count += 1
            Loop
            ' A complete state also counts as success, so a short sequence that finishes during
            ' the wait still returns True.
            If Not goTrigger.Executee.State.IsRunning And Not goTrigger.Executee.State.IsComplete Then
                Return New Responses.OSCResponseMessage(False, "Playback failed to run")
            Else
                Return New Responses.OSCResponseMessage(True, "")
            End If
        End Function

        Protected Overrides Function PackOSCActionData(msg As Message) As ActionData
            'AUDIO/../CUE/n/PB/g/GOPB
            Dim data As Double = Double.NaN
            If msg.IsNumericArgument(0) Then
                Double.TryParse(msg.Arguments(0).Data.ToString, data)
            End If
            ' Only the cue and playback containers are used. The motor and step fields are left
            ' empty.
            Return New ActionData(msg.GetContainer(2), "", msg.GetContainer(4), "", data, "")
        End Function
    End Class
End Namespace
