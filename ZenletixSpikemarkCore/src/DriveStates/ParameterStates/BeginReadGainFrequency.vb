' Reads the TERMINAL_2_FREQUENCY register into _drive.GainFrequency, then moves to
' EndReadGainFrequency. This is the same register whose write reply ends
' BeginWriteCommonParameters.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadGainFrequency
        Inherits BaseBeginReadParameter

        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY, Drive.DriveStateEnum.EndReadGainFrequency)
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for gain frequency")
            _drive.GainFrequency.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Gain Frequency(Pr.125)"
        End Function
    End Class
End Namespace
