' Resting messenger state. LoadMovement stores the movement as the messenger's CurrentMovement and
' moves to MovementLoaded. Other calls use the base handlers, so besides loading only SetInactive
' has an effect.
Namespace MessengerStates
Public Class Idle
    Inherits MessengerState
    Public Sub New(messenger As Messenger)
        MyBase.New(messenger)
    End Sub
    Public Overrides Sub LoadMovement(movement As Movements.Movement)
        _messenger.CurrentMovement = movement
        'Spike-Impl Assume that movement has actually been loaded
        SetMessengerState(StateEnum.MovementLoaded)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "Idle"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Idle"
    End Function

End Class
End Namespace
