''' <summary>
''' Receives console input for a playback: speed deltas, run-cue and deadman presses and releases,
''' heartbeats and general console events.
''' </summary>
Public Interface IPlaybackEventHandler
    Property Playback As IPlayback
    Sub OnSpeedChange(delta As Integer)
    Sub OnRunCueDown()
    Sub OnRunCueUp()
    Sub OnDeadmanDown()
    Sub OnDeadmanUp()
    Sub OnHeartbeat(evt As ConsoleEvent)
    Sub HandleConsoleEvent(ConsoleEvent As ConsoleEvent)
End Interface
