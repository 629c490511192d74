''' <summary>
''' Supplies a list of Stagehand objects to whatever consumes it.
''' </summary>
Public Interface IStagehandProvider

	Function GetStagehands() As List(Of Stagehand)

End Interface
