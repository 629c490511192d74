' Reads the A800 BRAKE_RELEASE_CURRENT register into _drive.BrakeReleaseCurrent, then moves to
' EndReadPLCParam1199.
Imports ZENLETIX.Logging
Namespace DriveStates.ParameterStates
    Public Class BeginReadPLCParam1199
        Inherits BaseBeginReadParameter
        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsetsA800.BRAKE_RELEASE_CURRENT, Drive.DriveStateEnum.EndReadPLCParam1199)
            ' A-series only, as in BeginWriteASeriesParameters, so D700 skips the read and still
            ' advances.
            _aSeriesOnly = True
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for PLC 1199")
            _drive.BrakeReleaseCurrent.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Brake Release Current (Pr.1199)"
        End Function
    End Class
End Namespace
