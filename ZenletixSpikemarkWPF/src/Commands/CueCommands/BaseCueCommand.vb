' Base for commands that depend on the playback manager's current cue: by default they are
' executable only while CurrentCue is set.
Imports Zenletix.SpikemarkCore

Namespace Commands.CueCommands
Public MustInherit Class BaseCueCommand
    Inherits SecuredCommand

    Protected ReadOnly _playbackManager As IPlaybackManager

    Public Sub New(playbackManager As IPlaybackManager)
        _playbackManager = playbackManager
        ' The manager must also implement INotifyPropertyChanged, or DirectCast throws. The
        ' subscription lets a change of CurrentCue re-query CanExecute.
        AddHandler DirectCast(_playbackManager, ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf HandlePlaybackManagerPropertyChanged
    End Sub

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return _playbackManager.CurrentCue IsNot Nothing
    End Function

    Protected Overridable Sub HandlePlaybackManagerPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "CurrentCue" Then
            Me.RaiseCanExecuteChanged(Nothing, Nothing)
        End If
    End Sub
End Class
End Namespace
