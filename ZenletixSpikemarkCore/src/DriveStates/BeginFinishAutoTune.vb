Imports ZENLETIX.Logging
Namespace DriveStates
    ''' <summary>
    ''' Ends tuning, whatever its result: stops rotation, clears the tuning mode, restores the PLC
    ''' program setting (A-series and E800) and returns the drive to external mode. EndFinishAutoTune
    ''' then resets the drive.
    ''' </summary>
    Public Class BeginFinishAutoTune
        Inherits BaseBeginDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub AutoTune()
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.DRIVE_CONTROL},{MitsubishiValues.STOP_COMMAND}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.AUTO_TUNE},{MitsubishiValues.AUTO_TUNE_OFF}")
            If _drive.DriveFamily <> Drive.DriveFamilyEnum.D700 Then
                _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsetsA800.PLC_FUNCTION},{_drive.PLC.ConvertUserUnitToDriveUnit()}")
            End If
            ' This must stay the last request, because ResponseReady waits for its answer.
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.CONTROL_MODE},{MitsubishiValues.EXT_MODE}")
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            If response.RequestedRegister = MitsubishiModbusOffsets.CONTROL_MODE Then
                _drive.State = _drive.States(Drive.DriveStateEnum.EndFinishAutoTune)
            End If
        End Sub

        ''' <summary>
        ''' The reset that follows still runs, so a drive left half way is reset.
        ''' </summary>
        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            ActivityLog.LogError(Me, $"Failed to finish auto tune Pr.{response.RequestedRegister} response {response.Register1Response}")
            _drive.State = _drive.States(Drive.DriveStateEnum.EndFinishAutoTune)
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Finish Auto Tune"
        End Function
    End Class
End Namespace
