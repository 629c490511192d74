''' <summary>
''' A playback's contract: its number, color and speed, the loaded cue, and the active sequences. It
''' also covers its hardware connection and event handler, and Go and SoftStop commands guarded by
''' CanExecuteGo. It notifies on property changes, tracks its dirty state, and raises events when Go
''' or stop runs or when the hardware connection drops.
''' </summary>
Public Interface IPlayback
    Inherits ComponentModel.INotifyPropertyChanged
    Inherits IPersistable

    ''' <summary>
    ''' The events pass the concrete Playback class as the sender, not IPlayback.
    ''' </summary>
    Event PlaybackHardwareConnectionLost(sender As Playback)
    Event PlaybackGoExecuted(sender As Playback)
    Event PlaybackStopExecuted(sender As Playback)

    ReadOnly Property ActiveSequences As Global.ZENLETIX.DataStructures.UniqueObservableList(Of Sequence)
    Property ArmedPlaybackGoTrigger As Triggers.PlaybackGoTrigger
    Property Color As String
    Property Connection As IConnection
    Property ConnectionProvider As ConnectionProviderBase
    ReadOnly Property ConnectionStatus As ConnectionState
    ReadOnly Property ContainsFaults As Boolean
    ReadOnly Property LoadedCueNumber As String
    Property LoadedCue As Cue
    Property Number As Integer
    Property PlaybackHardware As PlaybackEventHandlerBase
    ReadOnly Property PlaybackManager As IPlaybackManager
    Property Speed As Integer

    Sub ClearNonRunningFromActiveSequences()
    Sub ConnectToHardware()
    Sub DisconnectFromHardware()
    Sub Go()
    Sub SoftStop()
    Sub ReconnectToHardware()
    Function CanExecuteGo() As Boolean
    ''' <summary>
    ''' Compares against the concrete Playback class rather than IPlayback.
    ''' </summary>
    Function CompareTo(other As Playback) As Integer
    Function ToString() As String

End Interface
