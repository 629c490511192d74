' Unloads the current cue through the injected playback manager. SecureExecute ignores its
' parameter and unloads whatever cue is loaded, while CanExecute still requires a Preset that is
' not in the Running state.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.PresetCommands
    Public Class UnloadPresetCommand
        Inherits SecuredCommand

        Private ReadOnly _playbackManager As IPlaybackManager

        Public Sub New(ByVal playbackManager As IPlaybackManager)
            _playbackManager = playbackManager
        End Sub

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            Dim selectedPreset = TryCast(parameter, Preset)
            If selectedPreset Is Nothing Then
                Return False
            End If
            Return (Not selectedPreset.State.GetType() = GetType(GoableStates.Running))
        End Function

        Private _Name As String = "Unload Preset"
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        <AuthorizationAspect(PermissionName:="RunCue")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            ActivityLog.LogInfo("Unload Preset Command", "Executing")
            ' Runs without any parameter check, because the unload needs no preset.
            _playbackManager.UnloadCue()

        End Sub
    End Class
End Namespace
