' Stands in for NModbus.IModbusMaster of the NModbus library (only the members the callers use).
Namespace NModbus
    ''' <summary>
    ''' A Modbus master: sends requests to slaves and checks their replies.
    ''' </summary>
    Public Interface IModbusMaster

        ''' <summary>
        ''' The transport the requests go over; its timeouts are in milliseconds.
        ''' </summary>
        ReadOnly Property Transport As IModbusTransport

        ''' <summary>
        ''' Writes one coil (function 5). Throws SlaveException when the slave answers with a
        ''' Modbus exception, IOException when the connection fails or times out.
        ''' </summary>
        Sub WriteSingleCoil(slaveAddress As Byte, coilAddress As UShort, value As Boolean)

    End Interface
End Namespace
