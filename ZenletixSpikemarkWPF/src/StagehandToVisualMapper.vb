' Keeps two observable dictionaries that map stagehand view models to scenery controllers and back
' again.
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.DataStructures

Public Interface StagehandToVisualMapper

    Property StagehandToVisual As ObservableDictionary(Of StagehandVM, DynamicSceneryController)
    Property VisualToStagehand As ObservableDictionary(Of DynamicSceneryController, StagehandVM)

End Interface
