' Messenger state in which loads, runs and soft stops do nothing, because their base handlers are
' empty. SetActive returns it to Idle.
Namespace MessengerStates
Public Class Inactive
    Inherits MessengerState
    Sub New(messenger As Messenger)
        MyBase.New(messenger)
    End Sub

    Public Overrides Sub SetActive()
        SetMessengerState(StateEnum.Idle)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "Inactive"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Inactive"
    End Function

End Class
End Namespace
