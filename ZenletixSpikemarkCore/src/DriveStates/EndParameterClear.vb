' After the parameter clear finishes, logs it and starts writing the user's set by switching to
' BeginWriteParamSet and calling LoadParameterSet. That call returns to Idle if the set is missing
' or empty.
Imports ZENLETIX.Logging

Namespace DriveStates
    Public Class EndParameterClear
        Inherits BaseEndDriveState
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            ActivityLog.LogInfo(Me, "Done clearing params")
            _drive.State = _drive.States(Drive.DriveStateEnum.BeginWriteParamSet)
            _drive.State.LoadParameterSet()
        End Sub

        Public Overrides Function ToString() As String
            Return "End Parameter Clear"
        End Function
    End Class

End Namespace
