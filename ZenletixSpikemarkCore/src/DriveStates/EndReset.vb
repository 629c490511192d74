' When the reset completes, moves to BeginDetectFaults and calls DetectFaults on it, so the reset
' is followed immediately by a fault check.
Namespace DriveStates
    Public Class EndReset
        Inherits BaseEndDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginDetectFaults)
            _drive.State.DetectFaults()
        End Sub

        Public Overrides Function ToString() As String
            Return "End Reset Drive"
        End Function
    End Class

End Namespace
