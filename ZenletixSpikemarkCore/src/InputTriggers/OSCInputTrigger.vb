Imports Zenletix.SpikemarkCore.OpenSoundControl.Message
Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses
Imports PostSharp.Patterns.Threading
Imports ZENLETIX.Logging

Namespace InputTriggers
''' <summary>
''' Receives raw bytes from the trigger connection, parses them, hands them to the head action, and
''' sends OSC replies back through ResponseConnection. Replies go to whichever host sent the
''' incoming message.
''' </summary>
Public Class OSCInputTrigger
    Inherits BaseInputTrigger

    Public Sub New(
        stagehandProvider As IStagehandManager,
        cueProvider As ICueManager,
        playbackManager As IPlaybackManager
    )
        MyBase.New(stagehandProvider, cueProvider, playbackManager)

        ' Assigning through the property, not the field, subscribes HandleNewMessage to the new
        ' connection. The response connection's initial address is only a starting value, because
        ' HandleNewMessage overwrites it with each sender's address.
        TriggerConnection = New OpenSoundControl.ReceiveConnection(53001)
        ResponseConnection = New OSCStagehandConnection("192.168.10.240")
    End Sub


    Private _triggerConnection As IInputTriggerConnection
    Public Overrides Property TriggerConnection As IInputTriggerConnection
        Get
            Return _triggerConnection
        End Get
        Set(value As IInputTriggerConnection)
            ' Assigning the same instance again returns early. Without this the handler would be
            ' added a second time and each message would be handled twice.
            If value Is _triggerConnection Then Exit Property

            If Not _triggerConnection Is Nothing Then
                ' Unsubscribing from the old connection first means a replaced connection no
                ' longer drives this trigger.
                RemoveHandler _triggerConnection.OSCMessageReceived, AddressOf HandleNewMessage
            End If

            _triggerConnection = value
            AddHandler _triggerConnection.OSCMessageReceived, AddressOf HandleNewMessage
        End Set
    End Property


    ''' <summary>
    ''' Runs for each received datagram. The head action's result decides the replies: a data reply
    ''' goes out only when a response exists and its Data is a number, not NaN. A status reply is
    ''' always attempted. SendDataResponse itself does not consult ShouldRespond; only the status
    ''' path checks it.
    ''' </summary>
    Private Sub HandleNewMessage(
         msgBytes As Byte(),
         senderIp As String
     )
        ' The reply target is retargeted before any sending, so both replies for this message go
        ' to its sender.
        ResponseConnection.Address = senderIp

        Dim msg = New Zenletix.SpikemarkCore.OpenSoundControl.Message(msgBytes, Date.Now)
        ActivityLog.LogInfo("OSC Input Trigger", msg.PrettyPrint)
        Dim response As OSCResponseMessage =
            _headAction.HandleOSC(msg)
        If response IsNot Nothing AndAlso Not Double.IsNaN(response.Data) Then
            SendDataResponse(response, msg)
        End If
        SendStatusResponse(response, msg)
    End Sub

    ''' <summary>
    ''' Status replies use this fixed address and carry the encoded response as one string argument.
    ''' </summary>
    Private Const STATUS_MESSAGE_ADDRESS As String = "/spikemark/reply"
    ''' <summary>
    ''' Data replies prefix this to the incoming address. For example, "/cue/go" is answered on
    ''' "/reply/cue/go".
    ''' </summary>
    Private Const DATA_MESSAGE_BASE_ADDRESS As String = "/reply"

    Private Sub SendStatusResponse(response As OSCResponseMessage, incomingMsg As Zenletix.SpikemarkCore.OpenSoundControl.Message)
        If Not ShouldRespond Then Return
        ' A Nothing result from the head action is answered as a failure with "Invalid message."
        ' The offending address is logged.
        If response Is Nothing Then
            response = New OSCResponseMessage(False, "Invalid message.")
            ActivityLog.LogWarn("OSC Input Trigger", $"Bad address: {incomingMsg.AddressString}")
        End If

        ' Stamping the incoming address into the response lets the receiver match a status reply
        ' to the message it sent.
        response.Address = incomingMsg.AddressString
        Dim responseBack = New Zenletix.SpikemarkCore.OpenSoundControl.Message(STATUS_MESSAGE_ADDRESS)
        responseBack.AddStringArgument(response.EncodeMessage())
        ResponseConnection.IssueBytesRequest(responseBack.EncodeMessage())
    End Sub


    Private Sub SendDataResponse(
        response As OSCResponseMessage,
        incomingMsg As Zenletix.SpikemarkCore.OpenSoundControl.Message
    )
        ' The "/" passed to the constructor is immediately replaced by the composed reply address.
        Dim dataMessage = New Zenletix.SpikemarkCore.OpenSoundControl.Message("/")
        dataMessage.Address = DATA_MESSAGE_BASE_ADDRESS + incomingMsg.AddressString
        ' CSng narrows Data to single precision, so large or finely fractional values lose digits
        ' in the reply.
        dataMessage.AddFloatArgument(CSng(response.Data))
        ResponseConnection.IssueBytesRequest(dataMessage.EncodeMessage)
    End Sub
End Class
End Namespace
