' Stands in for NModbus.ModbusFactory of the NModbus library: makes a Modbus TCP master over a
' connected TcpClient.
Imports System.Net.Sockets

Namespace NModbus
    ''' <summary>
    ''' Creates Modbus masters.
    ''' </summary>
    Public Class ModbusFactory

        ''' <summary>
        ''' A Modbus TCP master that sends its requests over the given connected client.
        ''' </summary>
        Public Function CreateMaster(client As TcpClient) As IModbusMaster
            Return New ModbusIpMaster(New ModbusIpTransport(client))
        End Function

    End Class
End Namespace
