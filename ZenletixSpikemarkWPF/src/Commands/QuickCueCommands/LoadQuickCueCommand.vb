' Loads the quick cue either into the manager itself or into a given playback. It is allowed when
' the base check passes and the sequence step is idle, complete or faulted. Execute picks
' LoadToPlayback with the injected playback manager when the parameter is a Playback, and Load
' otherwise.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Namespace Commands.QuickCueCommands
    Public Class LoadQuickCueCommand
        Inherits BaseQuickCueCommand
        Private _playbackManager As IPlaybackManager
        Public Sub New(ByVal cueManager As QuickCueManager, ByVal playbackManager As IPlaybackManager)
            MyBase.New(cueManager)
            _playbackManager = playbackManager
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyBase.CanExecute(parameter) = False Then
                Return False
            End If
            If _cueManager.SequenceStep.State.IsIdle Then Return True
            If _cueManager.SequenceStep.State.IsComplete Then Return True
            If _cueManager.SequenceStep.State.IsFaulted Then Return True
            ' Any state other than the three above blocks loading.
            Return False
        End Function

        Public Overrides Sub Execute(ByVal param As Object)
            ' Nothing and non-Playback parameters both fall through to the plain Load.
            Dim playback As Playback = TryCast(param, Playback)

            If playback Is Nothing Then
                _cueManager.Load()
            Else
                _cueManager.LoadToPlayback(playback, _playbackManager)
            End If

        End Sub

    End Class
End Namespace
