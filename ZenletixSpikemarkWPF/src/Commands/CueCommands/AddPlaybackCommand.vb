' Adds a playback through the shared Show instance's playback manager, under an authorization
' attribute requiring the "Goable Editor" permission. The command always reports it can execute.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.CueCommands
Public Class AddPlaybackCommand
    Inherits SecuredCommand

    Dim _Name As String = "Add Playback"
    Protected Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return True
    End Function

    <AuthorizationAspect(PermissionName:="Goable Editor")>
    Protected Overrides Sub SecureExecute(param As Object)
        Show.Instance.PlaybackManager.AddPlayback()
    End Sub

    Public Overrides Function ToString() As String
        Return "Add Playback Command"
    End Function

End Class
End Namespace
