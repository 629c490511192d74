' Generic end state for the read chain. When the drive is ready for the next message, it switches
' to the configured next state and, by default, calls ReadParameter on it so the next register
' read starts at once.
Namespace DriveStates.ParameterStates
    Public Class EndReadParameter
        Inherits BaseEndDriveState
        Private ReadOnly _nextState As Drive.DriveStateEnum
        Private ReadOnly _shouldReadAgain As Boolean
        Public Sub New(drive As Drive, nextState As Drive.DriveStateEnum, Optional shouldReadAgain As Boolean = True)
            MyBase.New(drive)
            _nextState = nextState
            _shouldReadAgain = shouldReadAgain
        End Sub

        Protected Overrides Sub ReadyToSendNextMessage()
            _drive.State = _drive.States(_nextState)
            ' With shouldReadAgain False, the next state is entered but nothing is sent, so the
            ' chain pauses there until something else calls that state.
            If _shouldReadAgain Then
                _drive.State.ReadParameter()
            End If
        End Sub


        Public Overrides Function ToString() As String
            Return "End Read Parameter"
        End Function
    End Class

End Namespace
