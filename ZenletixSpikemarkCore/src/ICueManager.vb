''' <summary>
''' Holds the cue collection and returns the movements for a given Stagehand.
''' </summary>
Public Interface ICueManager
    ReadOnly Property Cues As CueCollection
    Function GetMovesForStagehand(stagehand As Stagehand) As List(Of Movements.Movement)

End Interface
