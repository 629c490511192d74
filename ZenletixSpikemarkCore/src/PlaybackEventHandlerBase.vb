' Connects a playback to a hardware console in both directions. Console events come in through
' HandleConsoleEvent and are routed to overridable On hooks. Playback property changes become
' outgoing sends such as Handshake, SetSpeed and CueStatusInfo. Derived classes supply
' SubscribeToPlayback, which runs whenever a playback is assigned, and override only the hooks
' they need.
Imports ZENLETIX.Logging.ActivityLog

Public MustInherit Class PlaybackEventHandlerBase
    Implements IPlaybackEventHandler
    Implements IPlaybackSender
    Protected _playback As IPlayback

    Protected MustOverride Sub SubscribeToPlayback()

    ''' <summary>
    ''' SubscribeToPlayback runs here, before any derived constructor body, so overrides cannot rely
    ''' on fields that the derived constructor sets.
    ''' </summary>
    Public Sub New(playback As IPlayback)
        _playback = playback
        SubscribeToPlayback()
    End Sub

    Public Property Playback As IPlayback Implements IPlaybackEventHandler.Playback
        Get
            Return _playback
        End Get
        <Obsolete("Playback will be a readonly property that can only be set in construction. This should not be used.", False)>
        Set(value As IPlayback)
            ' Only the first assignment is kept; a later one logs an error and leaves the existing
            ' playback and its subscriptions unchanged.
            If _playback IsNot Nothing Then
                LogError(Me, "Cannot set Playback property if already set. Please construct a new hardware handler instead.")
                Return
            End If

            _playback = value
            SubscribeToPlayback()
        End Set
    End Property
    Public Overridable Property SendMsg As Action(Of String)
        Protected Get
            Throw New NotImplementedException()
        End Get
        Set(value As Action(Of String))
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property IsConnected As Boolean = False

    ''' <summary>
    ''' The On hooks are empty by default, so a console event whose hook is not overridden is only
    ''' logged.
    ''' </summary>
    Public Overridable Sub OnSpeedChange(delta As Integer) Implements IPlaybackEventHandler.OnSpeedChange

    End Sub
    Public Overridable Sub OnRunCueDown() Implements IPlaybackEventHandler.OnRunCueDown

    End Sub
    Public Overridable Sub OnRunCueUp() Implements IPlaybackEventHandler.OnRunCueUp

    End Sub
    Public Overridable Sub OnDeadmanDown() Implements IPlaybackEventHandler.OnDeadmanDown

    End Sub
    Public Overridable Sub OnDeadmanUp() Implements IPlaybackEventHandler.OnDeadmanUp

    End Sub
    Public Overridable Sub OnHeartbeat(evt As ConsoleEvent) Implements IPlaybackEventHandler.OnHeartbeat
    End Sub

    Public Overridable Sub HandleConsoleEvent(evt As ConsoleEvent) Implements IPlaybackEventHandler.HandleConsoleEvent
        ' Opcodes not listed here are ignored. RUN_CUE and RUN_CUE_DOWN both call OnRunCueDown,
        ' but only RUN_CUE_UP calls OnRunCueUp.
        Select Case evt.Opcode
            Case ConsoleOpcodes.RUN_CUE
                LogInfo(Me, "Go button pressed")
                OnRunCueDown()
            Case ConsoleOpcodes.DEADMAN_DOWN
                LogInfo(Me, "HTR pressed")
                OnDeadmanDown()
            Case ConsoleOpcodes.DEADMAN_UP
                LogInfo(Me, "HTR released")
                OnDeadmanUp()
            Case ConsoleOpcodes.GET_SELECTED_MOTOR_INFO 'This should not show up, filtered out by ComWrapper above

            ' Heartbeat is the only event whose payload is passed to its hook, and it is not
            ' logged.
            Case ConsoleOpcodes.HEARTBEAT
                OnHeartbeat(evt)
            Case ConsoleOpcodes.RUN_CUE_DOWN
                LogInfo(Me, "Go button pressed")
                OnRunCueDown()
            Case ConsoleOpcodes.RUN_CUE_UP
                LogInfo(Me, "Go button released")
                OnRunCueUp()
        End Select
    End Sub

    Protected Overridable Sub HandlePlaybackPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' Changes raised by any object other than the current playback are ignored.
        If Not sender Is Playback OrElse SendMsg Is Nothing Then
            Return
        End If

        ' Property names must match these strings exactly. ContainsFaults and
        ' ArmedPlaybackGoTrigger both resend cue status, and a Number change calls the
        ' parameterless Handshake.
        Select Case e.PropertyName
            Case "Number"
                Handshake()
            Case "Color"
                StyleChange()
            Case "Speed"
                SetSpeed()
            Case "ContainsFaults"
                CueStatusInfo()
            Case "ArmedPlaybackGoTrigger"
                CueStatusInfo()
        End Select
    End Sub

    Public Overloads Overridable Sub StyleChange()
    End Sub
    Public Overloads Overridable Sub Handshake(number As Integer, color As String) Implements IPlaybackSender.Handshake
    End Sub
    Public Overloads Overridable Sub Handshake() Implements IPlaybackSender.Handshake
    End Sub

    Public Overloads Overridable Sub CueStatusInfo() Implements IPlaybackSender.CueStatusInfo
    End Sub
    Public Overloads Overridable Sub SetSpeed() Implements IPlaybackSender.SetSpeed
    End Sub
    Public Overloads Overridable Sub Disconnect() Implements IPlaybackSender.Disconnect
    End Sub
    ''' <summary>
    ''' Each call returns a new empty list, so no heartbeat messages go out unless a subclass
    ''' overrides this.
    ''' </summary>
    Public Overridable Function GetHeartbeatMessages() As List(Of String) Implements IPlaybackSender.GetHeartbeatMessages
        Return New List(Of String)
    End Function
End Class
