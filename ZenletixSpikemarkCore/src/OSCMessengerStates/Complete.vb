' Final state after a message is sent; it accepts either a new movement or a soft stop, and both
' return the messenger to Idle.
Imports Zenletix.SpikemarkCore.Movements

Namespace OSCMessengerStates
    Public Class Complete
        Inherits OSCMessengerState
        Public Sub New(hand As OSCStagehand)
            MyBase.New(hand)
        End Sub

        Public Overrides Sub LoadMovement(movement As OSCMessengerMovement)
            SetMessengerState(OSCMessengerState.StateEnum.Idle)
            ' Forwarding to the new current state, Idle, lets Idle store the movement and move on
            ' to MovementLoaded.
            _oscStagehand.OSCMessengerState.LoadMovement(movement)
        End Sub

        Public Overrides Sub SoftStop()
            SetMessengerState(OSCMessengerState.StateEnum.Idle)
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
