' Chains the two write phases. Once the common writes finish, it switches to
' BeginWriteASeriesParameters and calls WriteParameters to send the family-specific registers.
Imports ZENLETIX.Logging
Namespace DriveStates
    Public Class EndWriteCommonParameters
        Inherits BaseEndDriveState
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginWriteASeriesParameters)
            _drive.State.WriteParameters()
        End Sub
    End Class
End Namespace
