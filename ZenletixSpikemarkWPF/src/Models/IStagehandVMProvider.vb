' Returns the StagehandVM that belongs to a given core Stagehand.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Models


	Public Interface IStagehandVMProvider

		Function GetStagehandVmFromStagehand(stagehand As Stagehand) As StagehandVM

    End Interface

End Namespace
