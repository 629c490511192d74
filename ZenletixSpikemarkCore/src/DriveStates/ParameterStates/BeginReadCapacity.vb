' Reads the motor capacity register into _drive.Capacity as a raw drive value, then moves to
' EndReadCapacity. It applies to all families, and a failed read leaves Capacity unchanged.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadCapacity
        Inherits BaseBeginReadParameter
        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsets.MOTOR_CAPACITY, Drive.DriveStateEnum.EndReadCapacity)
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for motor capacity")
            _drive.Capacity.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Capacity (Pr.80)"
        End Function
    End Class

End Namespace
