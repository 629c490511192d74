' Fires playback number 1 when it has an armed go trigger, under an authorization attribute
' requiring the "RunCue" permission.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.CueCommands
Public Class RunCueCommand
    Inherits BaseCueCommand


    Sub New(playbackManager As IPlaybackManager)
        MyBase.New(playbackManager)
    End Sub

    Dim _Name As String = "Run Cue"
    Protected Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Overrides the base check, so a missing CurrentCue does not disable this command; it needs
    ''' only playback 1 to exist. The base still raises CanExecuteChanged on CurrentCue changes.
    ''' </summary>
    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        If _playbackManager Is Nothing Then Return False
        If _playbackManager.GetPlaybackByNumber(1) Is Nothing Then Return False
        Return True
    End Function

    <AuthorizationAspect(PermissionName:="RunCue")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        Dim playback As Playback = _playbackManager.GetPlaybackByNumber(1)
        ' A playback that exists but has no armed go trigger leaves the command enabled, yet it
        ' does nothing here.
        If playback IsNot Nothing AndAlso playback.ArmedPlaybackGoTrigger IsNot Nothing Then
            ActivityLog.LogInfo("Run Cue Command", "Executing")
            playback.Go()
        End If
    End Sub
End Class
End Namespace
