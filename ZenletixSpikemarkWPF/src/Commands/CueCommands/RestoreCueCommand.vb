' Restores a cue's stagehands through the base restore command. It supplies the cue's final
' movement for each stagehand, taken from GetFinalMovements. The cue, the stagehand view models
' and the playback manager go to the base constructor unchanged.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.CueCommands
    Public Class RestoreCueCommand
        Inherits BaseRestoreCommand

        Protected Overrides ReadOnly Property Name As String = "Restore Cue Command"

        Public Sub New(ByVal cue As Cue, ByVal stagehandSource As IList(Of StagehandVM), ByVal pbManager As IPlaybackManager)
            MyBase.New(cue, stagehandSource, pbManager)
        End Sub

        Protected Overrides Function BuildLastMovementDictionary() As Dictionary(Of Stagehand, Movement)
            Return _cue.GetFinalMovements()
        End Function
    End Class
End Namespace
