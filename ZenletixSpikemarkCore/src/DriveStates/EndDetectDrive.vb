' Once drive detection completes, moves to BeginDetectPoles and calls DetectDrive on it at once to
' continue detection.
Namespace DriveStates
    Public Class EndDetectDrive
        Inherits BaseEndDriveState
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginDetectPoles)
            _drive.State.DetectDrive()
        End Sub
    End Class
End Namespace
