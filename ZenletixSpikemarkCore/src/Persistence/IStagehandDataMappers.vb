' Mappers for Fx, messenger, Modbus effect and OSC stagehands. Each holds an IConnectionDataMapper
' and loads its stagehand from one element.
Namespace Persistence
    Public Interface IFxDataMapper
        Inherits IDataMapper

        Property ConnectionMapper As IConnectionDataMapper

        Function Load(e As XElement) As Fx

    End Interface

    Public Interface IMessengerDataMapper
        Inherits IDataMapper

        Property ConnectionMapper As IConnectionDataMapper

        Function Load(e As XElement) As Messenger

    End Interface

    Public Interface IModbusDataMapper
        Inherits IDataMapper

        Property ConnectionMapper As IConnectionDataMapper

        Function Load(e As XElement) As ModbusEffect

    End Interface

    Public Interface IOSCStagehandDataMapper
        Inherits IDataMapper

        Property ConnectionMapper As IConnectionDataMapper

        Function Load(e As XElement) As OSCStagehand

    End Interface
End Namespace
