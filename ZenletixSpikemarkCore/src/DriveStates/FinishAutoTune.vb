Imports Zenletix.SpikemarkCore.DriveStates

Namespace DriveStates

    ''' <summary>
    ''' Stops rotation, clears tuning mode, restores PLC function on models other than D700, and returns the
    ''' drive to external mode. It then records the tuned values as applied settings.
    ''' </summary>
    Public Class FinishAutoTune
        Inherits DriveState

        Public Sub New(ByVal drive As Drive, ByVal maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
        End Sub

        Public Overrides Sub GenerateRequests()

            ' revert back to settings before monitor. Note: This is done before modbus protocol to set it back in the case 
            _drive.PollingQue.Enqueue(
                                    String.Format("{0},{1},{2}",
                                    MotorOpcodes.MODBUS_WRITE_REGISTER,
                                    MitsubishiModbusOffsets.OPERTATION_MODE,
                                    MitsubishiValues.NET_MODE))

            _drive.PollingQue.Enqueue(
                    String.Format("{0},{1},{2}",
                    MotorOpcodes.MODBUS_WRITE_REGISTER,
                    MitsubishiModbusOffsets.DRIVE_CONTROL,
                    MitsubishiValues.STOP_ROTATION))

            _drive.PollingQue.Enqueue(
                                    String.Format("{0},{1},{2}",
                                    MotorOpcodes.MODBUS_WRITE_REGISTER,
                                    MitsubishiModbusOffsets.AUTO_TUNE,
                                    0))

            ' PLC function is written back and the drive reset for every model other than D700.
            If _drive.DriveModelNumber <> Drive.DriveModelEnum.D700 Then
                _drive.PollingQue.Enqueue(
                                      String.Format("{0},{1},{2}",
                                      MotorOpcodes.MODBUS_WRITE_REGISTER,
                                      MitsubishiModbusOffsetsA800.PLC_FUNCTION,
                                      _drive.PlcFunction))

                _drive.PollingQue.Enqueue(
                                    String.Format("{0},{1},{2}",
                                    MotorOpcodes.MODBUS_WRITE_REGISTER,
                                    MitsubishiModbusOffsets.RESET_DRIVE,
                                    1))

            End If

            ' External mode is written last, after the net mode writes above.
            _drive.PollingQue.Enqueue(
                        String.Format("{0},{1},{2}",
                        MotorOpcodes.MODBUS_WRITE_REGISTER,
                        MitsubishiModbusOffsets.OPERTATION_MODE,
                        MitsubishiValues.EXT_MODE))

            _drive.PollingQue.Enqueue(
                String.Format("{0}", MotorOpcodes.MODBUS_READ_REGISTER_RETURN))
        End Sub

        ''' <summary>
        ''' Any reply counts, so HandleValidResponse always runs and the state always moves to Idle.
        ''' </summary>
        Protected Overrides Function IsValidResponse(ByVal value() As String) As Boolean
            Return True
        End Function

        Protected Overrides Sub HandleValidResponse(ByVal value() As String)
            _drive.IsAutoTuning = False
            WriteVfdSettings()
            TransitionToState(Drive.DriveStateEnum.Idle)
        End Sub


        ''' <summary>
        ''' Copies the RAW values whatever AutoTuneStatus reports. On D700, the poles, encoder,
        ''' overspeed and terminal 1 values were not written to the drive by InitiateAutoTune.
        ''' </summary>
        Private Sub WriteVfdSettings()
            ' Sets the current/new vfd settings that the drive motor uses
            _drive.VFDCurrent = _drive.RAWCurrent
            _drive.VFDVoltage = _drive.RAWVoltage
            _drive.VFDCapacity = _drive.RAWCapacity
            _drive.VFDPoles = _drive.RAWPoles

            _drive.VFDBaseHz = _drive.RAWBaseFrequency
            _drive.VFDRatedHz = _drive.RAWRatedFrequency
            _drive.VFDTerminal2 = _drive.RAWTerminal2

            _drive.VFDEncoder = _drive.EncoderPPR
            _drive.VFDOverspeed = _drive.RAWOverspeed
            _drive.VFDTerminal1 = _drive.RAWTerminal1
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: " & "Finish Auto Tune"
        End Function

    End Class


End Namespace
