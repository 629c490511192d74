' Two OSC mappers that share a Show: one loads an OSCController, the other an OSCInputTrigger.
Namespace Persistence
    Public Interface IOSCDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(e As XElement) As OpenSoundControl.OSCController

    End Interface

    Public Interface IOSCInputDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(e As XElement) As InputTriggers.OSCInputTrigger

    End Interface
End Namespace
