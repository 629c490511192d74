' Reads the A800 TERMINAL_1_GAIN register, skipped on D700, then moves to EndREadSpeedGainMax. The
' reply value is only logged; no drive property is updated from it.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadSpeedGainMax
        Inherits BaseBeginReadParameter

        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsetsA800.TERMINAL_1_GAIN, Drive.DriveStateEnum.EndREadSpeedGainMax)
            _aSeriesOnly = True
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for C14")
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Speed Gain Max (Pr.C14)"
        End Function
    End Class
End Namespace
