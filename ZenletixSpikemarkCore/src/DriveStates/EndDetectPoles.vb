Namespace DriveStates
    Public Class EndDetectPoles
        Inherits BaseEndDriveState
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            ' After poles, model detection starts straight away.
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginDetectModel)
            ' State is assigned first, so this DetectDrive call runs on the BeginDetectModel
            ' instance from the drive's States table, not on this end state.
            _drive.State.DetectDrive()
        End Sub
    End Class
End Namespace
