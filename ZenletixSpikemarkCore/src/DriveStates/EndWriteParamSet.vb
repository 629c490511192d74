' Once every parameter in the set has been written, logs it, moves to BeginReset and calls Reset
' on it, so a reset follows the writes.
Imports ZENLETIX.Logging

Namespace DriveStates
    Public Class EndWriteParamSet
        Inherits BaseEndDriveState
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            ActivityLog.LogInfo(Me, "Done writing parameter set")
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginReset)
            _drive.State.Reset()
        End Sub
    End Class

End Namespace
