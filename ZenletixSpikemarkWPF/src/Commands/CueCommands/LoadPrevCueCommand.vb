' Loads the previous cue through the playback manager inherited from BaseCueCommand, behind the
' "RunCue" permission. The manager's CanLoadPreviousCue alone decides whether the command is
' enabled.
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore

Namespace Commands.CueCommands

    Public Class LoadPrevCueCommand
        Inherits BaseCueCommand

        Private _Name As String = "Load Previous Cue"

        Sub New(ByVal playbackManager As IPlaybackManager)
            MyBase.New(playbackManager)
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Return _playbackManager.CanLoadPreviousCue
        End Function

        <AuthorizationAspect(PermissionName:="RunCue")> _
        Protected Overrides Sub SecureExecute(parameter As Object)
            ' Checked again at execution, so nothing is loaded if the manager no longer allows it
            ' at that point.
            If (SecureCanExecute(parameter) = True) Then
                ZENLETIX.Logging.ActivityLog.LogInfo("Load Prev Cue Command", "Executing")
                _playbackManager.LoadPreviousCue()
            End If
        End Sub

    End Class

End Namespace
