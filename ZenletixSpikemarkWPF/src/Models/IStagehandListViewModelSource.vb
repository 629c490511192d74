' Supplies a stagehand list view model with a unique observable list of stagehands, a selection
' manager and a BrararenCommands set.
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.DataStructures

Namespace Models


    Public Interface IStagehandListViewModelSource
        Property StagehandSource As UniqueObservableList(Of StagehandVM)
        Property StagehandSelectionManager As IStagehandSelectionManager
        Property BrararenCommands As BrararenCommands

    End Interface

End Namespace
