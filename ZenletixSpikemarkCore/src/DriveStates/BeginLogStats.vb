Imports ZENLETIX.Logging
Namespace DriveStates
    ''' <summary>
    ''' One sampling cycle while a movement is logged: reads the output frequency, current and
    ''' voltage, shows them live and adds one DriveStats (with the position reported alongside the
    ''' voltage) to LoggedStats. EndLogStats starts the next cycle while the movement runs.
    ''' </summary>
    Public Class BeginLogStats
        Inherits BaseBeginDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub LogStats()
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{MitsubishiModbusOffsets.OUTPUT_FREQUECY},1")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{MitsubishiModbusOffsets.OUTPUT_CURRENT},1")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_READ_REGISTER},1,{MitsubishiModbusOffsets.OUTPUT_VOLTAGE},1")
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            Select Case response.RequestedRegister
                Case MitsubishiModbusOffsets.OUTPUT_FREQUECY
                    _drive.LiveFrequency = response.Register1Response * MitsubishiConversions.OUTPUT_FREQUECY_CONVERSION
                Case MitsubishiModbusOffsets.OUTPUT_CURRENT
                    _drive.LiveCurrent = response.Register1Response * MitsubishiConversions.OUTPUT_CURRENT_CONVERSION
                Case MitsubishiModbusOffsets.OUTPUT_VOLTAGE
                    _drive.LiveVoltage = response.Register1Response * MitsubishiConversions.OUTPUT_VOLTAGE_CONVERSION
                    If _drive.LoggedStats IsNot Nothing Then
                        _drive.LoggedStats.Add(New DriveStats(response.Position, _drive.LiveFrequency, _drive.LiveCurrent, _drive.LiveVoltage))
                    End If
                    _drive.State = _drive.States(Drive.DriveStateEnum.EndLogStats)
            End Select
        End Sub

        ''' <summary>
        ''' A missed sample is skipped; EndLogStats decides whether sampling goes on.
        ''' </summary>
        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            ActivityLog.LogWarn(Me, $"Failed to read drive stats register {response.RequestedRegister}")
            _drive.State = _drive.States(Drive.DriveStateEnum.EndLogStats)
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Log Stats"
        End Function
    End Class
End Namespace
