' Three XML data mappers for sequence actions. Each holds the Show and builds its action from an
' XElement plus an IGoable passed as executor.
Namespace Persistence
    Public Interface IMotorMethodActionDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(e As XElement, executor As IGoable) As SpikemarkActions.MotorMethodAction

    End Interface

    Public Interface IMotorUpdateActionDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(e As XElement, executor As IGoable) As SpikemarkActions.MotorUpdateAction

    End Interface

    Public Interface IPlaybackUpdateActionDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(e As XElement, executor As IGoable) As SpikemarkActions.PlaybackUpdateAction

    End Interface
End Namespace
