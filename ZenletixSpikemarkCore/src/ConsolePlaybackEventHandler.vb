Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

''' <summary>
''' The hardware of one playback on the console: its port's messages drive the playback (go
''' button, deadman), and the playback's number, colour, cue status and speed are sent back to the
''' port in the console's message format, with the playback number as the component id.
''' </summary>
Public Class ConsolePlaybackEventHandler
    Inherits PlaybackEventHandlerBase

    Private _sendMsg As Action(Of String)

    Public Sub New(playback As IPlayback)
        MyBase.New(playback)
    End Sub

    ''' <summary>
    ''' Sends a text message to the playback's port; set to the connection's IssueRequest.
    ''' </summary>
    Public Overrides Property SendMsg As Action(Of String)
        Protected Get
            Return _sendMsg
        End Get
        Set(value As Action(Of String))
            _sendMsg = value
        End Set
    End Property

    Protected Overrides Sub SubscribeToPlayback()
        AddHandler _playback.PropertyChanged, AddressOf HandlePlaybackPropertyChanged
    End Sub

    ''' <summary>
    ''' Handles a message from the playback's port. Unreadable text is logged and dropped, as is a
    ''' press the current user may not make.
    ''' </summary>
    Public Sub HandleMessage(sender As Object, msg As String)
        Dim evt As ConsoleEvent
        Try
            evt = ConsoleMessageConverter.ConvertMessageToEvent(msg)
        Catch ex As ArgumentException
            ActivityLog.LogWarn(Me, String.Format("Received invalid message from console - tossing message: {0}", msg))
            Return
        End Try
        Try
            HandleConsoleEvent(evt)
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' The go button runs the loaded cue; Playback.Go refuses it while hold-to-run is enforced and
    ''' not held.
    ''' </summary>
    <AuthorizationAspect(PermissionName:="RunCue")>
    Public Overrides Sub OnRunCueDown()
        _playback.Go()
    End Sub

    Public Overrides Sub OnDeadmanDown()
        _playback.PlaybackManager.IsHTR = True
    End Sub

    Public Overrides Sub OnDeadmanUp()
        _playback.PlaybackManager.IsHTR = False
    End Sub

    ''' <summary>
    ''' The console answers each heartbeat with "1" once it holds this playback's handshake; any
    ''' other answer repeats the handshake.
    ''' </summary>
    Public Overrides Sub OnHeartbeat(evt As ConsoleEvent)
        IsConnected = evt.Args.Count = 1 AndAlso evt.Args(0) = "1"
        If Not IsConnected Then Handshake()
    End Sub

    ''' <summary>
    ''' The colour travels in the handshake, so a new colour is sent as a new handshake.
    ''' </summary>
    Public Overrides Sub StyleChange()
        Handshake()
    End Sub

    Public Overrides Sub Handshake(number As Integer, color As String)
        Send(ConsoleOpcodes.HANDSHAKE, number, color)
    End Sub

    Public Overrides Sub Handshake()
        Handshake(_playback.Number, _playback.Color)
    End Sub

    Public Overrides Sub CueStatusInfo()
        Send(ConsoleOpcodes.CUE_STATUS, _playback.Number, _playback.LoadedCueNumber, If(_playback.ContainsFaults, "1", "0"))
    End Sub

    Public Overrides Sub SetSpeed()
        Send(ConsoleOpcodes.SET_SPEED, _playback.Number, _playback.Speed.ToString())
    End Sub

    Public Overrides Sub Disconnect()
        Send(ConsoleOpcodes.DISCONNECT, _playback.Number)
        IsConnected = False
    End Sub

    Public Overrides Function GetHeartbeatMessages() As List(Of String)
        Return New List(Of String) From {ConsoleMessageConverter.ConvertEventToMessage(New ConsoleEvent(ConsoleOpcodes.HEARTBEAT, _playback.Number, New List(Of String)))}
    End Function

    Private Sub Send(opcode As ConsoleOpcodes, number As Integer, ParamArray args As String())
        _sendMsg(ConsoleMessageConverter.ConvertEventToMessage(New ConsoleEvent(opcode, number, args.ToList())))
    End Sub

End Class
