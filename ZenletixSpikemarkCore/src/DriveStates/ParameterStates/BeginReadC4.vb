' Reads the TERMINAL_2_FREQUENCY_GAIN register into _drive.C4 as a raw drive value, then moves to
' EndReadC4. BeginWriteCommonParameters writes this same register from this same property.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadC4
        Inherits BaseBeginReadParameter
        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsets.TERMINAL_2_FREQUENCY_GAIN, Drive.DriveStateEnum.EndReadC4)
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for C4")
            _drive.C4.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read C4 (Pr.C4)"
        End Function
    End Class

End Namespace
