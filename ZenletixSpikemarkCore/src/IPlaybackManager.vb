''' <summary>
''' Coordinates the set of playbacks: loading the current, next or previous cue, unloading, adding,
''' removing and finding playbacks by number, connecting, handshaking and soft-stopping them. Flags
''' govern HTR and release-to-run enforcement, playback stacking, and speed reset on cue load. A
''' lost hardware connection on any playback is re-raised through PlaybackHardwareConnectionLost.
''' </summary>
Public Interface IPlaybackManager
    Inherits ComponentModel.INotifyPropertyChanged

    Event PlaybackHardwareConnectionLost(sender As Playback)

    ReadOnly Property Playbacks As Global.ZENLETIX.DataStructures.ObservableSet(Of Playback)
    Property ShouldEnforceHTR As Boolean
    Property ShouldEnforcePlaybackHTR As Boolean
    Property ShouldEnforceReleaseToRun As Boolean
    Property IsHTR As Boolean
    Property IsPlaybackStackingAllowed As Boolean
    Property IsResetPlaybackSpeedOnCueLoad As Boolean
    ReadOnly Property CurrentCue As Cue
    Property ConnectionProvider As ConnectionProviderBase
    ReadOnly Property ConnnectionStatus As ConnectionState

    Sub LoadCue(cue As Cue)
    Sub LoadNextCue()
    Sub LoadPreviousCue()
    ''' <summary>
    ''' Each cue-loading method has a matching CanLoad query that callers can check first.
    ''' </summary>
    Function CanLoadCue(cue As Cue) As Boolean
    Function CanLoadNextCue() As Boolean
    Function CanLoadPreviousCue() As Boolean

    Sub UnloadCue()

    Function GetPlaybackByNumber(number As Integer) As Playback
    Function AddPlayback() As Playback

    Sub RemovePlayback(pbNumber As Integer)
    Sub ConnectPlaybacks()
    ''' <summary>
    ''' This overload takes a list of playback IDs; the other takes no arguments.
    ''' </summary>
    Sub ConnectPlaybacks(playbackIds As List(Of Integer))
    Sub DisconnectPlaybacks()
    Sub PlaybacksHandshake()
    Sub SoftStop()

    Sub HandlePlaybackConnectionLost(sender As Playback)

End Interface
