' Sends the OSC message held by a movement and then hands over to Complete.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Movements

Namespace OSCMessengerStates
    Public Class Running
        Inherits OSCMessengerState
        Public Sub New(hand As OSCStagehand)
            MyBase.New(hand)
        End Sub
        Public Overrides Sub RunMovement(movement As OSCMessengerMovement)
            ' The movement's position must be an OSCMessageSpike; if this cast or the send throws,
            ' the state stays Running.
            Dim tgtPosition = DirectCast(movement.Position, OSCMessageSpike)
            ' The message is encoded to bytes and handed to the stagehand's connection in one
            ' request.
            _oscStagehand.Connection.IssueBytesRequest(tgtPosition.OSCMessage.EncodeMessage)
            ActivityLog.LogInfo(Me, String.Format("Sent message: {0}", tgtPosition.OSCMessage))
            SetMessengerState(OSCMessengerState.StateEnum.Complete)
        End Sub

        Public Overrides ReadOnly Property StateName As String
            Get
                Return "Running"
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "Running Cue"
        End Function
    End Class
End Namespace
