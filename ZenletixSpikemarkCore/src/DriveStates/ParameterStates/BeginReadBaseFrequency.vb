' Reads the base frequency register on every drive family and stores the raw reply in
' _drive.BaseFrequency, then moves to EndReadBaseFrequency. A failed read leaves the value
' unchanged.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadBaseFrequency
        Inherits BaseBeginReadParameter

        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsets.BASE_FREQUENCY, Drive.DriveStateEnum.EndReadBaseFrequency)
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for base frequency")
            _drive.BaseFrequency.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Base Frequency (Pr.3)"
        End Function
    End Class
End Namespace
