' Resting state. The only drive operation it overrides is ClearParams, which switches to
' BeginParamClear and forwards the same call there to start the clear.
Namespace DriveStates
    Public Class Idle
        Inherits BaseDriveState
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

        Public Overrides Sub ClearParams()
        _drive.State = _drive.States(Drive.DriveStateEnum.BeginParamClear)
        _drive.State.ClearParams()
    End Sub

        Public Overrides Function ToString() As String
            Return "Idle"
        End Function
    End Class
End Namespace
