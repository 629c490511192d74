' Reads the A800 motor poles register into _drive.Poles, then moves to EndReadPoles. On D700 the
' read is skipped, because BeginWriteASeriesParameters never writes this register there either.
Imports ZENLETIX.Logging
Namespace DriveStates.ParameterStates
    Public Class BeginReadPoles
        Inherits BaseBeginReadParameter
        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsetsA800.MOTOR_POLES, Drive.DriveStateEnum.EndReadPoles)
            _aSeriesOnly = True
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for motor poles")
            _drive.Poles.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Poles (Pr.81)"
        End Function
    End Class
End Namespace
