' Runs the motor and polls the drive's auto-tune status until the drive reports an end code.
' GenerateRequests queues a network-mode write, a reverse-rotation write and a read of the
' AUTO_TUNE register. HandleValidResponse maps the returned code to an AutoTuneStatus message and,
' for the listed end codes, moves to FinishAutoTune. Every response counts as valid, so the base
' retry path is never taken here.
Imports Zenletix.SpikemarkCore.DriveStates

Namespace DriveStates

    Public Class AutoTune
        Inherits DriveState

        Public Sub New(ByVal drive As Drive, ByVal maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
        End Sub

        ''' <summary>
        ''' Does not call MyBase.GenerateRequests, so these sends do not advance CurrentTry.
        ''' </summary>
        Public Overrides Sub GenerateRequests()
            _drive.PollingQue.Enqueue(
                                    String.Format("{0},{1},{2}",
                                    MotorOpcodes.MODBUS_WRITE_REGISTER,
                                    MitsubishiModbusOffsets.OPERTATION_MODE,
                                    MitsubishiValues.NET_MODE))

            _drive.PollingQue.Enqueue(
                        String.Format("{0},{1},{2}",
                        MotorOpcodes.MODBUS_WRITE_REGISTER,
                        MitsubishiModbusOffsets.DRIVE_CONTROL,
                        MitsubishiValues.REVERSE_ROTATION))

            _drive.PollingQue.Enqueue(
                                    String.Format("{0},{1}",
                                    MotorOpcodes.MODBUS_READ_REGISTER,
                                    MitsubishiModbusOffsets.AUTO_TUNE))
            _drive.PollingQue.Enqueue(
                                    String.Format("{0}", MotorOpcodes.MODBUS_READ_REGISTER_RETURN))
        End Sub

        Protected Overrides Function IsValidResponse(ByVal value() As String) As Boolean
            Return True
        End Function

        Protected Overrides Sub HandleValidResponse(ByVal value() As String)
            ' IsValidResponse accepts everything, so a non-numeric value(1) makes Integer.Parse
            ' throw here.
            Dim state As Integer = Integer.Parse(value(1))
            ActivityLog.Instance.AddLogItem(
               New LogItem(Me, state, TraceEventType.Information))

            _drive.AutoTuneStatus = "Tuning Drive"
            _drive.IsAutoTuning = True

            ' A code not listed here, such as 1, leaves the state on AutoTune with the status
            ' "Tuning Drive", and no transition happens.
            If state = 0 Then
                TuningComplete("Error: Something went wrong try again")
            ElseIf state = 13 Or state = 3 Then
                TuningComplete("Finished Tuning")
            ElseIf state = 8 Then
                TuningComplete("Error: Forced End")
            ElseIf state = 9 Then
                TuningComplete("Error: Inverter protective function operation")
            ElseIf state = 91 Then
                TuningComplete("Error: Current limit (stall prevention) function was activated")
            ElseIf state = 92 Then
                TuningComplete("Error: Converter output voltage reached 75% of rated value")
            ElseIf state = 93 Then
                TuningComplete("Error: A motor is not connected")
            End If

            ' This runs after any transition, so it clears this instance's counter and not the new
            ' state's counter.
            CurrentTry = 0
        End Sub

        Private Sub TuningComplete(ByVal message As String)
            ' Currently doesn't check for errors in tuning.
            _drive.AutoTuneStatus = message
            ' Every end code, whether an error or a success, leads to FinishAutoTune.
            TransitionToState(Drive.DriveStateEnum.FinishAutoTune)
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: " & "Auto Tune"
        End Function

    End Class

End Namespace
