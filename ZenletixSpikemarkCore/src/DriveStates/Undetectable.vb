' State with no overrides of its own; every operation falls through to BaseDriveState's handling.
Namespace DriveStates
    Public Class Undetectable
        Inherits BaseDriveState
        Public Sub New(drive As Drive)
            MyBase.New(drive)
        End Sub

    End Class
End Namespace
