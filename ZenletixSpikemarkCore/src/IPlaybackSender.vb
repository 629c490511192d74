''' <summary>
''' Sends playback messages (handshakes, cue status, speed and disconnect) and supplies heartbeat
''' message strings.
''' </summary>
Public Interface IPlaybackSender
    Sub Handshake(number As Integer, color As String)
    Sub Handshake()
    Sub CueStatusInfo()
    Sub SetSpeed()
    Sub Disconnect()
    Function GetHeartbeatMessages() As List(Of String)
End Interface
