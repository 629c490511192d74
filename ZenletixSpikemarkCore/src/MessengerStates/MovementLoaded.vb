' Messenger state holding a loaded cue. Its handlers switch state first and then, where needed,
' call the same method on the new current state. One RunMovement call therefore passes through
' MovementLoaded, Running and Complete in turn.
Namespace MessengerStates
Public Class MovementLoaded
    Inherits MessengerState

    Sub New(messenger As Messenger)
        MyBase.New(messenger)
    End Sub

    Public Overrides Sub RunMovement(move As Movements.Movement)
        SetMessengerState(StateEnum.Running)
        ' MessengerState is now the Running state, which sends the message.
        _messenger.MessengerState.RunMovement(move)
    End Sub

    Public Overrides Sub LoadMovement(movement As Movements.Movement)
        SetMessengerState(StateEnum.Idle)
        _messenger.MessengerState.LoadMovement(movement)
    End Sub

    Public Overrides Sub SoftStop()
        SetMessengerState(StateEnum.Idle)
    End Sub
    ''' <summary>
    ''' The argument is not checked; any unload returns to Idle.
    ''' </summary>
    Public Overrides Sub UnloadMovement(movement As Movements.Movement)
        SetMessengerState(StateEnum.Idle)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "MovementLoaded"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Loaded Cue"
    End Function

End Class
End Namespace
