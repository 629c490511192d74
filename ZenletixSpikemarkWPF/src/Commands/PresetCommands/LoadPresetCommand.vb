' Loads a Preset into the injected playback manager. The command is enabled only when the
' parameter is a Preset whose state is not Running.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.PresetCommands
    Public Class LoadPresetCommand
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
            ' Compares exact runtime types, so a state that only derives from Running still counts
            ' as not running.
            Return (Not selectedPreset.State.GetType() = GetType(GoableStates.Running))
        End Function

        Private _Name As String = "Load Preset"
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        <AuthorizationAspect(PermissionName:="RunCue")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            Dim selectedPreset = TryCast(parameter, Preset)
            ' Checked again because Execute can be called without a prior CanExecute.
            If selectedPreset IsNot Nothing Then
                ActivityLog.LogInfo("Load Preset Command", "Executing")
                _playbackManager.LoadCue(selectedPreset)

            End If
        End Sub
    End Class
End Namespace
