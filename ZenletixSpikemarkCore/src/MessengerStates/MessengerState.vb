' Base of the messenger state machine. Each state keeps its messenger and changes state by setting
' messenger.MessengerState to the entry in messenger.States for a StateEnum value. Every handler
' does nothing by default except SetInactive, which moves to Inactive from any state that does not
' override it.
Namespace MessengerStates
Public MustInherit Class MessengerState
    Protected _messenger As Messenger
    Public Sub New(messenger As Messenger)
        _messenger = messenger
    End Sub

    Public Overridable Sub SetInactive()
        SetMessengerState(StateEnum.Inactive)
    End Sub
    Public Overridable Sub LoadMovement(movement As Movements.Movement)
    End Sub
    Public Overridable Sub UnloadMovement(movement As Movements.Movement)
    End Sub
    Public Overridable Sub RunMovement(movement As Movements.Movement)
    End Sub
    Public Overridable Sub SoftStop()
    End Sub
    Public Overridable Sub SetActive()
    End Sub

    Public MustOverride ReadOnly Property StateName As String
    Overrides Function ToString() As String
        Return "Base State"
    End Function
    ''' <summary>
    ''' messenger.States must hold an entry for every StateEnum value a state may request.
    ''' </summary>
    Protected Sub SetMessengerState(newState As StateEnum)
        _messenger.MessengerState = _messenger.States(newState)
    End Sub
    Public Enum StateEnum
        Idle
        MovementLoaded
        Running
        Complete
        Inactive
    End Enum
End Class
End Namespace
