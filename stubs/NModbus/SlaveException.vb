' Stands in for NModbus.SlaveException of the NModbus library: a slave answered with a Modbus
' exception response.
Namespace NModbus
    ''' <summary>
    ''' Thrown when a slave answers a request with a Modbus exception response.
    ''' </summary>
    Public Class SlaveException
        Inherits Exception

        Public Sub New(slaveAddress As Byte, functionCode As Byte, slaveExceptionCode As Byte)
            MyBase.New($"Slave {slaveAddress} answered function {functionCode} with exception code {slaveExceptionCode}.")
        End Sub

    End Class
End Namespace
