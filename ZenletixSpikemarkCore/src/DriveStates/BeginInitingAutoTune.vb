Imports ZENLETIX.Logging
Namespace DriveStates
    ''' <summary>
    ''' Reached after the motor values were written with auto tuning requested. Switches off the PLC
    ''' program (A-series and E800), takes the drive into network mode and starts offline tuning.
    ''' The answer to the tuning write leads to EndInitingAutoTune.
    ''' </summary>
    Public Class BeginInitingAutoTune
        Inherits BaseBeginDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub AutoTune()
            ActivityLog.LogInfo(Me, "Starting auto tune")
            _drive.AutotuneStatus = "Tuning Drive"
            Dim tuneMode As Integer = MitsubishiValues.AUTO_TUNE_START_D700
            If _drive.DriveFamily <> Drive.DriveFamilyEnum.D700 Then
                tuneMode = MitsubishiValues.AUTO_TUNE_START
                _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsetsA800.PLC_FUNCTION},0")
            End If
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.CONTROL_MODE},{MitsubishiValues.NET_MODE}")
            ' This must stay the last request, because ResponseReady waits for its answer.
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.AUTO_TUNE},{tuneMode}")
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            If response.RequestedRegister = MitsubishiModbusOffsets.AUTO_TUNE Then
                _drive.State = _drive.States(Drive.DriveStateEnum.EndInitingAutoTune)
            End If
        End Sub

        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            ActivityLog.LogError(Me, $"Failed to start auto tune Pr.{response.RequestedRegister} response {response.Register1Response}")
            _drive.AutotuneStatus = "Error: the drive refused to start tuning"
            _drive.IsAutoTuning = False
            _drive.State = _drive.States(Drive.DriveStateEnum.Idle)
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Initing Auto Tune"
        End Function
    End Class
End Namespace
