' Last step of the parameter write. During auto-tuning it hands over to BeginInitingAutoTune and
' calls AutoTune; otherwise it reads the parameters back from the drive via ReadParameters.
Imports ZENLETIX.Logging
Namespace DriveStates
    Public Class EndWriteASeriesParameters
        Inherits BaseEndDriveState

        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            If _drive.IsAutoTuning Then
                _drive.State = _drive.States(Drive.DriveStateEnum.BeginInitingAutoTune)
                _drive.State.AutoTune()
            Else
                _drive.ReadParameters()
            End If
        End Sub
    End Class
End Namespace
