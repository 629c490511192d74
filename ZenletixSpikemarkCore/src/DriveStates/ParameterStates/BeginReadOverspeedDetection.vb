' Reads the A800 overspeed detection register into _drive.OverspeedDetection, then moves to
' EndReadOverspeedDetection.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadOverspeedDetection
        Inherits BaseBeginReadParameter
        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsetsA800.OVERSPEED_DETECTION, Drive.DriveStateEnum.EndReadOverspeedDetection)
            ' A-series only: on D700 no request is sent and the chain moves straight to
            ' EndReadOverspeedDetection.
            _aSeriesOnly = True
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for overspeed detection")
            _drive.OverspeedDetection.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Overspeed Detection (Pr.374)"
        End Function
    End Class

End Namespace
