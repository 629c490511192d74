' Ends fault detection by returning the drive to Idle, with no follow-up request. ToString
' supplies the display name.
Namespace DriveStates
    Public Class EndDetectFaults
        Inherits BaseEndDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            _drive.State = _drive.States(Drive.DriveStateEnum.Idle)
        End Sub

        Public Overrides Function ToString() As String
            Return "End Detect Drive Fault"
        End Function
    End Class
End Namespace
