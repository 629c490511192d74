' Reads the rated current register on every family into _drive.Current as a raw drive value, then
' moves to EndReadCurrent. This is the register BeginWriteCommonParameters writes from the same
' property.
Imports ZENLETIX.Logging

Namespace DriveStates.ParameterStates
    Public Class BeginReadCurrent
        Inherits BaseBeginReadParameter

        Public Sub New(drive As Drive)
            MyBase.New(drive, MitsubishiModbusOffsets.RATED_CURRENT, Drive.DriveStateEnum.EndReadCurrent)
        End Sub

        Protected Overrides Sub ResponseReady(response As FastStatusModbusResponse)
            ActivityLog.LogInfo(Me, $"Read {response.Register1Response} for rated current")
            _drive.Current.RawDriveValue = response.Register1Response
            TransitionToNextState()
        End Sub

        Public Overrides Function ToString() As String
            Return "Begin Read Rated Current (Pr.9)"
        End Function
    End Class
End Namespace
