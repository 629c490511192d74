' Lets a user with the "RunCue" permission pick a cue in a JumpToCueDialog and load it through the
' playback manager. The command is disabled while such a dialog is open. Execute checks the same
' flag, so a second dialog is not opened while one is already showing.
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.CueCommands

    Public Class JumpToCueCommand
        Inherits SecuredCommand

        Private _playbackManager As SpikemarkCore.IPlaybackManager
        Private _Name As String = "Jump To Cue"

        Sub New(ByVal playbackManager As SpikemarkCore.IPlaybackManager)
            MyBase.New()

            _playbackManager = playbackManager
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Return Not JumpToCueDialog.IsOpen
        End Function

        <AuthorizationAspect(PermissionName:="RunCue")> _
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            If Not JumpToCueDialog.IsOpen Then
                Dim jdlg As New JumpToCueDialog
                ' The cue is loaded only when the dialog returns True, a cue was chosen and the
                ' playback manager accepts it; every other outcome does nothing.
                If Not jdlg.ShowDialog() Then ' cancel if false
                    'cancel
                ElseIf jdlg.Cue Is Nothing Or _playbackManager.CanLoadCue(jdlg.Cue) = False Then
                    'cancel
                Else 'ok to load
                    ' Logged only on the path that loads a cue.
                    ZENLETIX.Logging.ActivityLog.LogInfo(Me, "Executed")
                    _playbackManager.LoadCue(jdlg.Cue)
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Jump To Cue Command"
        End Function

    End Class

End Namespace
