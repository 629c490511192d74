' Loads the given cue through the playback manager inherited from BaseCueCommand, behind the
' "RunCue" permission. It is enabled only for a Cue parameter whose state is not Running.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.CueCommands

    Public Class LoadCueCommand
        Inherits BaseCueCommand

        Private _Name As String = "Load Cue"

        Sub New(ByVal playbackManager As IPlaybackManager)
            MyBase.New(playbackManager)
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Dim lCue As Cue = TryCast(parameter, Cue)
            If (lCue Is Nothing) Then
                Return False
            Else
                ' The type comparison is exact, so only a state whose type is exactly
                ' GoableStates.Running blocks loading; any other state allows it.
                Return Not lCue.State.GetType Is GetType(SpikemarkCore.GoableStates.Running)
            End If
        End Function

        <AuthorizationAspect(PermissionName:="RunCue")> _
        Protected Overrides Sub SecureExecute(parameter As Object)
            Dim lCue As Cue = TryCast(parameter, Cue)
            ' Execute repeats only the type check, not the running check.
            If (Not lCue Is Nothing) Then
                ZENLETIX.Logging.ActivityLog.LogInfo("Load Cue Command", "Executing")
                _playbackManager.LoadCue(lCue)
            End If
        End Sub

    End Class

End Namespace
