''' <summary>
''' The drive (Modbus) part of one fast status reply from a motor controller. The controller
''' forwards MODBUS_READ_REGISTER and MODBUS_WRITE_REGISTER requests to the drive and reports each
''' answer once, in the ModbusRequestedReg and ModbusReg1 fields of the next fast status; while it
''' has no answer to report, ModbusReg1 holds BaseDriveState.UNSIGNED_READY_FOR_NEXT_RESPONSE.
''' The motor hands each one to Drive.State.HandleModbusResponseReturned.
''' </summary>
Public Class FastStatusModbusResponse

    ''' <param name="requestedRegister">The register the answer belongs to (0 when there is none).</param>
    ''' <param name="register1Response">The register's value, the value written, or a controller
    ''' code at or above BaseDriveState.INVALID_RESPONSE_RANGE.</param>
    ''' <param name="position">The motor position reported in the same fast status.</param>
    Public Sub New(ByVal requestedRegister As Integer, ByVal register1Response As Integer, ByVal position As Double)
        _RequestedRegister = requestedRegister
        _Register1Response = register1Response
        _Position = position
    End Sub

    Public ReadOnly Property RequestedRegister As Integer

    Public ReadOnly Property Register1Response As Integer

    Public ReadOnly Property Position As Double

    Public Overrides Function ToString() As String
        Return $"Pr register {RequestedRegister} = {Register1Response} at {Position}"
    End Function
End Class
