' Writes the motor parameters shared by every drive family. On E800 only, it first puts the drive
' into network mode and writes the stop value to the control and operation mode registers.
' Completion is keyed to the TERMINAL_2_FREQUENCY reply, the last write issued, after which
' EndWriteCommonParameters hands over to the A-series write. A failed write sends the drive to
' Idle and clears auto-tuning.
Imports ZENLETIX.Logging
Namespace DriveStates
    Public Class BeginWriteCommonParameters
        Inherits BaseBeginDriveState
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub WriteParameters()
            ActivityLog.LogInfo(Me, "Begin write common parameters")
            ' Reset parameters including control mode
        If _drive.DriveFamily = Drive.DriveFamilyEnum.E800 Then
            ' The E800 writes are issued first: network mode, then the stop value on CONTROL_MODE
            ' and on OPERATION_MODE.
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.CONTROL_MODE},{MitsubishiValues.NET_MODE}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.CONTROL_MODE},{MitsubishiValues.STOP_COMMAND}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.OPERATION_MODE},{MitsubishiValues.STOP_COMMAND}")
        End If
        ' These seven writes go to every family. TERMINAL_2_FREQUENCY has to remain the last one
        ' issued because ResponseReady keys on its reply.
        _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY_GAIN},{_drive.C4.ConvertUserUnitToDriveUnit()}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.BASE_FREQUENCY},{_drive.BaseFrequency.ConvertUserUnitToDriveUnit()}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.RATED_CURRENT},{_drive.Current.ConvertUserUnitToDriveUnit()}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.MOTOR_CAPACITY},{_drive.Capacity.ConvertUserUnitToDriveUnit()}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.RATED_VOLTAGE},{_drive.Voltage.ConvertUserUnitToDriveUnit()}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.RATED_FREQUENCY},{_drive.MotorFrequency.ConvertUserUnitToDriveUnit()}")
        _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY},{_drive.GainFrequency.ConvertUserUnitToDriveUnit()}")
    End Sub

        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            ActivityLog.LogError(Me, $"Failed to write common parameters Pr.{response.RequestedRegister} response {response.Register1Response}")
            ' Any rejected write aborts the write chain and cancels auto-tuning, so the A-series
            ' phase is never reached.
            _drive.State = _drive.States(Drive.DriveStateEnum.Idle)
            _drive.IsAutoTuning = False
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ' On E800, ten replies arrive. The first nine, including both CONTROL_MODE replies,
            ' are ignored, and only the tenth advances the state.
            If response.RequestedRegister = MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY Then
                ActivityLog.LogInfo(Me, "All common responses received")
                _drive.State = _drive.States(Drive.DriveStateEnum.EndWriteCommonParameters)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Write Common Parameters"
        End Function
    End Class

End Namespace
