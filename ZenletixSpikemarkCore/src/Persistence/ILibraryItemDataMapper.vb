' Loads a machine library item from XML, using a motor mapper for the motor data.
Imports Zenletix.SpikemarkCore.MachineLibrary

Namespace Persistence
    Public Interface ILibraryItemDataMapper
        Inherits IDataMapper

        Property MotorMapper As IMotorDataMapper

        Function Load(e As XElement) As MachineLibraryItem

    End Interface
End Namespace
