' Holds a loaded movement until it is run, replaced, unloaded or soft stopped.
Imports Zenletix.SpikemarkCore.Movements

Namespace OSCMessengerStates
    Public Class MovementLoaded
        Inherits OSCMessengerState
        Public Sub New(hand As OSCStagehand)
            MyBase.New(hand)
        End Sub

        Public Overrides Sub RunMovement(move As OSCMessengerMovement)
            SetMessengerState(OSCMessengerState.StateEnum.Running)
            ' Running's RunMovement sends the message and moves on to Complete, so one call from
            ' this state carries the movement all the way through. The movement passed here is
            ' used, not the one stored on the stagehand.
            _oscStagehand.OSCMessengerState.RunMovement(move)
        End Sub

        Public Overrides Sub LoadMovement(movement As OSCMessengerMovement)
            ' Going through Idle lets Idle store the new movement in place of the old one.
            SetMessengerState(OSCMessengerState.StateEnum.Idle)
            _oscStagehand.OSCMessengerState.LoadMovement(movement)
        End Sub

        Public Overrides Sub SoftStop()
            SetMessengerState(OSCMessengerState.StateEnum.Idle)
        End Sub

        Public Overrides Sub UnloadMovement(movement As OSCMessengerMovement)
            SetMessengerState(OSCMessengerState.StateEnum.Idle)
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
