' Probes for a drive by reading its rated-current register. Any non-negative integer reply counts
' as detection and moves on to DetectModel. Invalid replies are retried up to the configured
' limit. Once the tries are used up, the drive is marked NotDetected and the state switches to
' Undetectable.
Imports System.Diagnostics
Imports Zenletix.SpikemarkCore.DriveStates

Namespace DriveStates

    Public Class DetectDrive
        Inherits DriveState

        Public Sub New(ByVal drive As Drive, ByVal maxDriveRetries As Integer)
            MyBase.New(drive, maxDriveRetries)
        End Sub

        ''' <summary>
        ''' Counts each send as a try through MyBase, including resends from the base retry path,
        ''' then reads the rated-current register.
        ''' </summary>
        Public Overrides Sub GenerateRequests()
            ' Sending read request to trigger a response.
            MyBase.GenerateRequests()
            _drive.PollingQue.Enqueue(
                String.Format("{0},{1}",
                                  MotorOpcodes.MODBUS_READ_REGISTER,
                                  MitsubishiModbusOffsets.RATED_CURRENT))
            _drive.PollingQue.Enqueue(String.Format("{0}", MotorOpcodes.MODBUS_READ_REGISTER_RETURN))
        End Sub

        Protected Overrides Sub HandleValidResponse(ByVal value() As String)
            ActivityLog.Instance.AddLogItem(
                    New LogItem(Me, "Drive Detected", TraceEventType.Information))
            TransitionToState(Drive.DriveStateEnum.DetectModel)
        End Sub

        ''' <summary>
        ''' Runs on each retry except the last one, which the base class resends without calling
        ''' this hook.
        ''' </summary>
        Protected Overrides Sub HandleRetry()
            _drive.DriveDetected = Drive.DriveDetectedStatus.Detecting
            _drive.DriveModel = "Sensing"
            _drive.DriveModelNumber = Drive.DriveModelEnum.Sensing
        End Sub

        Protected Overrides Sub HandleNoResponse()
            _drive.DriveDetected = Drive.DriveDetectedStatus.NotDetected
            TransitionToState(Drive.DriveStateEnum.Undetectable)
        End Sub

        Public Overrides Function ToString() As String
            Return _drive.Motor.Name & ": Drive - State: " & "Detect Drive"
        End Function

    End Class

End Namespace
