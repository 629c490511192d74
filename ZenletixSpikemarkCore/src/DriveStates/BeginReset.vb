Imports ZENLETIX.Logging
Namespace DriveStates
    ''' <summary>
    ''' Resets the inverter. An inverter that resets may not answer the write, so any answer leads to
    ''' WaitForDriveReset, which waits until it answers again.
    ''' </summary>
    Public Class BeginReset
        Inherits BaseBeginDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub Reset()
            ActivityLog.LogInfo(Me, "Resetting drive")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.RESET_DRIVE},{MitsubishiValues.RESET_COMMAND}")
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            _drive.State = _drive.States(Drive.DriveStateEnum.WaitForDriveReset)
        End Sub

        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            _drive.State = _drive.States(Drive.DriveStateEnum.WaitForDriveReset)
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Reset Drive"
        End Function
    End Class
End Namespace
