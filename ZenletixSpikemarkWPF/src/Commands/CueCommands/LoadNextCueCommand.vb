' Loads the next cue through the injected playback manager, and is enabled only while the manager
' reports that a next cue can be loaded. Execute requires the "RunCue" permission and checks that
' condition again before logging and loading, so a stale enabled state does nothing.
Imports Zenletix.SpikemarkCore
Imports ZENLETIX.Logging

Namespace Commands.CueCommands
    Public Class LoadNextCueCommand
        Inherits BaseCueCommand

        Protected Overrides ReadOnly Property Name As String = "Load Next Cue"

        Public Sub New(ByVal playbackManager As IPlaybackManager)
            MyBase.New(playbackManager)
        End Sub

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            Return _playbackManager.CanLoadNextCue()
        End Function

        <SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="RunCue")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            If (SecureCanExecute(parameter)) Then
                ActivityLog.LogInfo("Load Next Cue Command", "Executing")
                _playbackManager.LoadNextCue()
            End If
        End Sub
    End Class
End Namespace
