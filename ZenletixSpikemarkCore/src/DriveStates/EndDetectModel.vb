' Once the model is detected, switches to BeginDetectCapacity and immediately calls DetectDrive on
' it to continue the detection chain.
Namespace DriveStates
    Public Class EndDetectModel
        Inherits BaseEndDriveState


        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginDetectCapacity)
            _drive.State.DetectDrive()
        End Sub
    End Class
End Namespace
