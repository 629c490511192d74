''' <summary>
''' Exposes the StagehandCollection, without a setter.
''' </summary>
Public Interface IStagehandManager
    ReadOnly Property Stagehands As StagehandCollection
End Interface
