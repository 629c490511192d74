' Reads the A800 encoder pulses register into _drive.EncoderResolution, then moves to
' EndReadEncoderPPR.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadEncoderPPR
        Inherits BaseBeginReadParameter

        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsetsA800.ENCODER_PULSES, Drive.DriveStateEnum.EndReadEncoderPPR)
            ' Marked A-series only, so D700 skips the read but still advances to
            ' EndReadEncoderPPR.
            _aSeriesOnly = True
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for encoder PPR")
            _drive.EncoderResolution.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Encoder PPR (Pr.369)"
        End Function
    End Class
End Namespace
