' Prepares the drive for auto-tuning by writing the motor values held in the drive's RAW fields
' and then starting tuning. GenerateRequests queues the writes, then a read of the AUTO_TUNE
' register and a read-return. Any response counts as valid and moves straight to AutoTune, which
' polls the tuning result, so the reply's content is never examined. D700 drives get a shorter
' sequence, while other models also get poles, encoder and gain settings and a drive reset.
Imports Zenletix.SpikemarkCore.DriveStates

Namespace DriveStates

    Public Class InitiateAutoTune
        Inherits DriveState

        Public Sub New(ByVal drive As Drive, ByVal maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
        End Sub


        ''' <summary>
        ''' Does not call MyBase.GenerateRequests, so the try counter stays at 0. Because
        ''' IsValidResponse always returns true, the retry hooks are never used.
        ''' </summary>
        Public Overrides Sub GenerateRequests()

            ' Drive sends back error if the current is not set before modffing the rpm.
            _drive.PollingQue.Enqueue(
                                        String.Format("{0},{1},{2}",
                                        MotorOpcodes.MODBUS_WRITE_REGISTER,
                                        MitsubishiModbusOffsets.RATED_CURRENT,
                                        _drive.RAWCurrent))

            ' Rated voltage, capacity, base and rated frequency, and terminal 2 frequency follow
            ' the current. Each is taken straight from the drive's RAW values.
            _drive.PollingQue.Enqueue(
                                        String.Format("{0},{1},{2}",
                                        MotorOpcodes.MODBUS_WRITE_REGISTER,
                                        MitsubishiModbusOffsets.RATED_VOLTAGE,
                                        _drive.RAWVoltage))

            _drive.PollingQue.Enqueue(
                                        String.Format("{0},{1},{2}",
                                        MotorOpcodes.MODBUS_WRITE_REGISTER,
                                        MitsubishiModbusOffsets.MOTOR_CAPACITY,
                                        _drive.RAWCapacity))

            _drive.PollingQue.Enqueue(
                                      String.Format("{0},{1},{2}",
                                      MotorOpcodes.MODBUS_WRITE_REGISTER,
                                      MitsubishiModbusOffsets.BASE_FREQUENCY,
                                      _drive.RAWBaseFrequency))

            _drive.PollingQue.Enqueue(
                                      String.Format("{0},{1},{2}",
                                      MotorOpcodes.MODBUS_WRITE_REGISTER,
                                      MitsubishiModbusOffsets.RATED_FREQUENCY,
                                      _drive.RAWRatedFrequency))

            _drive.PollingQue.Enqueue(
                                      String.Format("{0},{1},{2}",
                                      MotorOpcodes.MODBUS_WRITE_REGISTER,
                                      MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY,
                                      _drive.RAWTerminal2))

            ' APPLIED_MOTOR is written with the fixed value 3 for every model.
            _drive.PollingQue.Enqueue(
                                      String.Format("{0},{1},{2}",
                                      MotorOpcodes.MODBUS_WRITE_REGISTER,
                                      MitsubishiModbusOffsets.APPLIED_MOTOR,
                                      3))

            ' The model number is the one set by DetectModel. D700 only gets AUTO_TUNE set to 11
            ' here, and every other value, including Sensing, takes the Else branch.
            If _drive.DriveModelNumber = Drive.DriveModelEnum.D700 Then
                _drive.PollingQue.Enqueue(
                                   String.Format("{0},{1},{2}",
                                   MotorOpcodes.MODBUS_WRITE_REGISTER,
                                   MitsubishiModbusOffsets.AUTO_TUNE,
                                   11))
            Else
                ' Poles, encoder pulses, overspeed and terminal 1 gain are written only in this
                ' branch, and before tuning is switched on.
                _drive.PollingQue.Enqueue(
                                     String.Format("{0},{1},{2}",
                                     MotorOpcodes.MODBUS_WRITE_REGISTER,
                                     MitsubishiModbusOffsetsA800.MOTOR_POLES,
                                     _drive.RAWPoles))

                ' The PLC function is cleared before tuning; FinishAutoTune writes the saved
                ' _drive.PlcFunction back on these same models.
                _drive.PollingQue.Enqueue(
                                     String.Format("{0},{1},{2}",
                                     MotorOpcodes.MODBUS_WRITE_REGISTER,
                                     MitsubishiModbusOffsetsA800.PLC_FUNCTION,
                                     0))

                _drive.PollingQue.Enqueue(
                                      String.Format("{0},{1},{2}",
                                      MotorOpcodes.MODBUS_WRITE_REGISTER,
                                      MitsubishiModbusOffsetsA800.ENCODER_PULSES,
                                      _drive.EncoderPPR))

                _drive.PollingQue.Enqueue(
                                     String.Format("{0},{1},{2}",
                                     MotorOpcodes.MODBUS_WRITE_REGISTER,
                                     MitsubishiModbusOffsetsA800.OVERSPEED_DETECTION,
                                     _drive.RAWOverspeed))

                _drive.PollingQue.Enqueue(
                                     String.Format("{0},{1},{2}",
                                     MotorOpcodes.MODBUS_WRITE_REGISTER,
                                     MitsubishiModbusOffsetsA800.TERMINAL_1_GAIN,
                                     _drive.RAWTerminal1))

                ' On these models AUTO_TUNE is set to 1, followed by network mode and a drive
                ' reset.
                _drive.PollingQue.Enqueue(
                                     String.Format("{0},{1},{2}",
                                     MotorOpcodes.MODBUS_WRITE_REGISTER,
                                     MitsubishiModbusOffsets.AUTO_TUNE,
                                     1))

                _drive.PollingQue.Enqueue(
                                     String.Format("{0},{1},{2}",
                                     MotorOpcodes.MODBUS_WRITE_REGISTER,
                                     MitsubishiModbusOffsets.OPERTATION_MODE,
                                     MitsubishiValues.NET_MODE))

                _drive.PollingQue.Enqueue(
                                     String.Format("{0},{1},{2}",
                                     MotorOpcodes.MODBUS_WRITE_REGISTER,
                                     MitsubishiModbusOffsets.RESET_DRIVE,
                                     1))


            End If

            ' Network mode is written for every model after the model-specific block, so non-D700
            ' drives receive it both before and after the reset write.
            _drive.PollingQue.Enqueue(
                        String.Format("{0},{1},{2}",
                        MotorOpcodes.MODBUS_WRITE_REGISTER,
                        MitsubishiModbusOffsets.OPERTATION_MODE,
                        MitsubishiValues.NET_MODE))


            ' The read and read-return produce a reply for HandleResponse, but its value is
            ' ignored.
            _drive.PollingQue.Enqueue(String.Format("{0},{1}", MotorOpcodes.MODBUS_READ_REGISTER, MitsubishiModbusOffsets.AUTO_TUNE))
            _drive.PollingQue.Enqueue(String.Format("{0}", MotorOpcodes.MODBUS_READ_REGISTER_RETURN))

        End Sub

        Protected Overrides Function IsValidResponse(ByVal value() As String) As Boolean
            Return True
        End Function

        Protected Overrides Sub HandleValidResponse(ByVal value() As String)
            ' Any reply, whatever its value, moves to AutoTune.
            TransitionToState(Drive.DriveStateEnum.AutoTune)
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: " & "Initiate Auto Tune"
        End Function


    End Class

End Namespace
