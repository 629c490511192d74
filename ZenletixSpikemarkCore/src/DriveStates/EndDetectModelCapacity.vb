' After capacity detection, moves to BeginDetectFaults and calls DetectFaults on it, so detection
' continues straight into the fault check.
Namespace DriveStates
    Public Class EndDetectModelCapacity
        Inherits BaseEndDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginDetectFaults)
            _drive.State.DetectFaults()
        End Sub
    End Class
End Namespace
