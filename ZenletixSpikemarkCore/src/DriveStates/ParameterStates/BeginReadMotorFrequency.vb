' Reads the rated frequency register on every family into _drive.MotorFrequency as a raw drive
' value, then moves to EndReadMotorFrequency. A failed read leaves the property unchanged.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadMotorFrequency
        Inherits BaseBeginReadParameter
        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsets.RATED_FREQUENCY, Drive.DriveStateEnum.EndReadMotorFrequency)
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for rated motor frequency")
            _drive.MotorFrequency.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Rated Motor Frequency (Pr.84)"
        End Function
    End Class
End Namespace
