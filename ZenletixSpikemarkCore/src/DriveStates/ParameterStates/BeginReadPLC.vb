' Reads the A800 PLC_FUNCTION register into _drive.PLC, then moves to EndReadPLC. On D700 the read
' is skipped because the state is marked A-series only.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadPLC
        Inherits BaseBeginReadParameter

        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsetsA800.PLC_FUNCTION, Drive.DriveStateEnum.EndReadPLC)
            _aSeriesOnly = True
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for PLC")
            _drive.PLC.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read PLC (Pr.414)"
        End Function
    End Class
End Namespace
