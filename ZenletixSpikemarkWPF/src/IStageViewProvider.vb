' Holds a stage provider and creates new DXViewportView stage views, named if a name is given.
Imports Ab3d.DirectX.Controls
Imports Zenletix.SpikemarkCore

Public Interface IStageViewProvider

	Property StageProvider As IStageProvider
	Function CreateNewStageView(Optional name As String = "") As DXViewportView

End Interface
