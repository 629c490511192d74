' Messenger state reached after a message has been sent. LoadMovement drops to Idle and then
' forwards the movement there, so the next cue loads in a single call. SoftStop only returns to
' Idle.
Namespace MessengerStates
Public Class Complete
    Inherits MessengerState
    Sub New(messenger As Messenger)
        MyBase.New(messenger)
    End Sub
    Public Overrides Sub LoadMovement(movement As Movements.Movement)
        SetMessengerState(StateEnum.Idle)
        ' MessengerState now holds the Idle state, so Idle does the actual load.
        _messenger.MessengerState.LoadMovement(movement)
    End Sub

    Public Overrides Sub SoftStop()
        SetMessengerState(StateEnum.Idle)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "Complete"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Complete cue"
    End Function

End Class
End Namespace
