' Stands in for the Modbus TCP master of the NModbus library (only the functions the callers use).
Imports System.IO

Namespace NModbus
    ''' <summary>
    ''' Builds the request PDUs and checks the replies of a Modbus TCP master.
    ''' </summary>
    Friend Class ModbusIpMaster
        Implements IModbusMaster

        Private Const WriteSingleCoilFunction As Byte = 5

        Private ReadOnly _transport As ModbusIpTransport

        Public Sub New(transport As ModbusIpTransport)
            _transport = transport
        End Sub

        Public ReadOnly Property Transport As IModbusTransport Implements IModbusMaster.Transport
            Get
                Return _transport
            End Get
        End Property

        ''' <summary>
        ''' Function 5: the coil address and FF00 (on) or 0000 (off), big-endian. The slave echoes
        ''' the request.
        ''' </summary>
        Public Sub WriteSingleCoil(slaveAddress As Byte, coilAddress As UShort, value As Boolean) Implements IModbusMaster.WriteSingleCoil
            Dim request As Byte() = {WriteSingleCoilFunction,
                                     CByte(coilAddress >> 8), CByte(coilAddress And &HFF),
                                     If(value, CByte(&HFF), CByte(0)), 0}
            Dim reply As Byte() = _transport.SendRequest(slaveAddress, request)
            If Not reply.SequenceEqual(request) Then
                Throw New IOException("The reply to WriteSingleCoil does not echo the request.")
            End If
        End Sub

    End Class
End Namespace
