' Fx command built from two dependencies: the stagehand selection manager, passed on to
' BaseFxCommand, and an IPlaybackManager held in a private field for the life of the command.
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class FxAddRunNextCueActionCommand
    Inherits BaseFxCommand

    Private _playbackManager As IPlaybackManager

    Public Sub New(stagehandSelectionManager As IStagehandSelectionManager, playbackManager As IPlaybackManager)
        MyBase.New(stagehandSelectionManager)
        _playbackManager = playbackManager
    End Sub

    Public Overrides Sub Execute(param As Object)
    End Sub

End Class
End Namespace
