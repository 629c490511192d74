' Closes an auto-tune run. Once the drive is ready for the next message, it logs, clears
' IsAutoTuning and then calls Reset on the drive.
Imports ZENLETIX.Logging
Namespace DriveStates
    Public Class EndFinishAutoTune
        Inherits BaseEndDriveState
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
        ActivityLog.LogInfo(Me, "Resetting drive")
        _drive.IsAutoTuning = False
        _drive.Reset()
    End Sub

        Public Overrides Function ToString() As String
            Return "End Finish Auto Tune"
        End Function
    End Class
End Namespace
