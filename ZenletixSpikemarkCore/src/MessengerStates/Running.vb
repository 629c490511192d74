' Messenger state that does the send. RunMovement reads the MessengerSpike held in the movement's
' Position, sends its message on the messenger's connection, logs it and then moves to Complete.
Imports ZENLETIX.Logging

Namespace MessengerStates
Public Class Running
    Inherits MessengerState
    Sub New(messenger As Messenger)
        MyBase.New(messenger)
    End Sub

    Public Overrides Sub RunMovement(movement As Movements.Movement)
        ' If Position is not a MessengerSpike, CType throws here and the state stays at Running.
        Dim spike = CType(movement.Position, MessengerSpike)
        _messenger.Connection.IssueRequestNow(spike.Message)
        ActivityLog.LogInfo(Me, $"Sent message: {spike.Message}")
        SetMessengerState(StateEnum.Complete)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "Running"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Runninc Cue"
    End Function

End Class
End Namespace
