' Tracks one current stagehand and an observable collection of selected ones, and raises property
' changes.
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Collections.ObjectModel

Namespace ViewModels

	Public Interface IStagehandSelectionManager
        Inherits Global.System.ComponentModel.INotifyPropertyChanged

        Property SelectedStagehand As StagehandVM
        ReadOnly Property SelectedStagehands As ObservableCollection(Of StagehandVM)

        ''' <summary>
        ''' Selection can be set to a single stagehand by index or by object, grown, shrunk,
        ''' cleared, extended to a child's parent, or queried.
        ''' </summary>
        Sub SelectSingleStagehand(index As Integer)
        Sub SelectSingleStagehand(stagehand As StagehandVM)
        Sub AddToSelection(stagehand As StagehandVM)
        Sub AddParentToSelection(child As StagehandVM)
        Sub RemoveFromSelection(stagehand As StagehandVM)
        Sub ClearSelection()
        Function StagehandIsSelected(stagehand As StagehandVM) As Boolean

    End Interface

End Namespace
