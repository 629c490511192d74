' Reads the rated voltage register on every family into _drive.Voltage as a raw drive value, then
' moves to EndReadVoltage. A failed read leaves Voltage unchanged.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadVoltage
        Inherits BaseBeginReadParameter

        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsets.RATED_VOLTAGE, Drive.DriveStateEnum.EndReadVoltage)
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for rated voltage")
            _drive.Voltage.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Rated Voltage (Pr.83)"
        End Function
    End Class

End Namespace
