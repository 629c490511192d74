' Resting state in which a movement can be loaded; run and stop requests fall to the base class's
' empty handlers.
Imports Zenletix.SpikemarkCore.Movements

Namespace OSCMessengerStates
    Public Class Idle
        Inherits OSCMessengerState
        Public Sub New(hand As OSCStagehand)
            MyBase.New(hand)
        End Sub


        Public Overrides Sub LoadMovement(movement As OSCMessengerMovement)
            ' The movement is kept on the stagehand after the state changes, and a later load
            ' replaces it.
            _oscStagehand.CurrentMovement = movement
            SetMessengerState(OSCMessengerState.StateEnum.MovementLoaded)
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
