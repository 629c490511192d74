' After the auto-tune setup finishes, switches to WaitForAutoTune and calls AutoTune on it, so the
' next auto-tune step starts at once without waiting.
Imports ZENLETIX.Logging

Namespace DriveStates
    Public Class EndInitingAutoTune
        Inherits BaseEndDriveState
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            _drive.State = _drive.States(Drive.DriveStateEnum.WaitForAutoTune)
            _drive.State.AutoTune()
        End Sub

        Public Overrides Function ToString() As String
            Return "End Initing Autotune"
        End Function
    End Class
End Namespace
