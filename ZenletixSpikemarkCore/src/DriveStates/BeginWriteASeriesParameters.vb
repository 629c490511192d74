' Writes the A800-specific motor registers to the drive over Modbus after the common write, then
' waits for the reply to the final write before moving to EndWriteASeriesParameters.
' WriteParameters issues the requests and records in _lastRegister which register goes last.
' ResponseReady ignores every reply until that one returns. A rejected write ends the sequence
' early through ResponseInvalid.
Imports ZENLETIX.Logging
Namespace DriveStates
    Public Class BeginWriteASeriesParameters
        Inherits BaseBeginDriveState
        ''' <summary>
        ''' Reset on every WriteParameters call, so a CONTROL_MODE trigger left by an earlier E800
        ''' run never carries over into a later run.
        ''' </summary>
        Private _lastRegister As String = MitsubishiModbusOffsetsA800.MOTOR_POLES
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub WriteParameters()
            ' D700 goes straight to the end state without issuing any request, so there is no
            ' reply for ResponseReady to wait on.
            If _drive.DriveFamily = Drive.DriveFamilyEnum.D700 Then
                ' Don't write registers that don't exist
                _drive.State = _drive.States(Drive.DriveStateEnum.EndWriteASeriesParameters)
            Else
                ' Last param to return depends on auto-tuning, tuning uses all of the enumerated registers
                _lastRegister = MitsubishiModbusOffsetsA800.MOTOR_POLES
                ActivityLog.LogInfo(Me, "Begin writing A-series parameters")
            ' Each request has the form opcode, unit 1, register, value in drive units;
            ' MOTOR_POLES is the last of these five, and it stays the trigger unless CONTROL_MODE
            ' follows.
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsetsA800.ENCODER_PULSES},{_drive.EncoderResolution.ConvertUserUnitToDriveUnit()}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsetsA800.OVERSPEED_DETECTION},{_drive.OverspeedDetection.ConvertUserUnitToDriveUnit()}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsetsA800.CONTROL_METHOD},{_drive.ControlMethod.ConvertUserUnitToDriveUnit()}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsetsA800.BRAKE_RELEASE_CURRENT},{_drive.BrakeReleaseCurrent.ConvertUserUnitToDriveUnit()}")
            _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsetsA800.MOTOR_POLES},{_drive.Poles.ConvertUserUnitToDriveUnit()}")
            ' Do not reset control mode during auto-tuning
                If _drive.DriveFamily = Drive.DriveFamilyEnum.E800 And Not _drive.IsAutoTuning Then
                    ' E800 outside auto-tuning writes CONTROL_MODE after MOTOR_POLES, so the
                    ' trigger moves to it and the MOTOR_POLES reply is then ignored like the
                    ' others.
                    _lastRegister = MitsubishiModbusOffsets.CONTROL_MODE
                    _drive.IssueNetworkRequest($"{MotorOpcodes.MODBUS_WRITE_REGISTER},1,{MitsubishiModbusOffsets.CONTROL_MODE},{MitsubishiValues.EXT_MODE}")
                End If
            End If
        End Sub

        Protected Overrides Sub ResponseInvalid(response As FastStatusModbusResponse)
            ActivityLog.LogError(Me, $"Failed to write A-series parameters Pr.{response.RequestedRegister} response {response.Register1Response}")
            ' Going Idle with IsAutoTuning cleared means EndWriteASeriesParameters never runs, so
            ' auto-tune cannot start after a failed write.
            _drive.State = _drive.States(Drive.DriveStateEnum.Idle)
            _drive.IsAutoTuning = False
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            If response.RequestedRegister = _lastRegister Then
                ActivityLog.LogInfo(Me, "All A-series responses received")
                _drive.State = _drive.States(Drive.DriveStateEnum.EndWriteASeriesParameters)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Write A-Series Parameters"
        End Function
    End Class

End Namespace
