Imports ZENLETIX.DataStructures
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Triggers

''' <summary>
''' Holds the show's playbacks and the cue loaded on them. Loading a cue arms its playback go
''' triggers; once every playback of the current cue has had its go, the next cue is loaded, so
''' the next go runs the next cue.
''' </summary>
Public Class PlaybackManager
    Inherits BaseComponent
    Implements IPlaybackManager

    ''' <summary>
    ''' Forwarded from each playback's own event by HandlePlaybackConnectionLost, after a warning is
    ''' logged.
    ''' </summary>
    Public Event PlaybackHardwareConnectionLost(sender As Playback) Implements IPlaybackManager.PlaybackHardwareConnectionLost

#Region "Fields"
    Private ReadOnly _cueSource As CueCollection
    ''' <summary>
    ''' Declared WithEvents so HandlePlaybacksCollectionChanged can hook and unhook each playback's
    ''' events as playbacks are added or removed.
    ''' </summary>
    Private WithEvents _playbacks As New ObservableSet(Of Playback)
    Private _connectionProvider As ConnectionProviderBase
    Private _currentCue As Cue
    Private _isHTR As Boolean = False
    ''' <summary>
    ''' Stacking is on by default, so a new cue can be loaded while the current one runs.
    ''' </summary>
    Private _isPlaybackStackingAllowed As Boolean = True
    Private _isResetPlaybackSpeedOnCueLoad As Boolean = False
    Private _shouldEnforceHTR As Boolean = False
    Private _shouldEnforcePlaybackHTR As Boolean = False
    Private _shouldEnforceReleaseToRun As Boolean = False
#End Region

#Region "Construction"
    Public Sub New(cueSource As CueCollection, connectionProvider As ConnectionProviderBase)
        _cueSource = cueSource
        _connectionProvider = connectionProvider
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Playbacks As ObservableSet(Of Playback) Implements IPlaybackManager.Playbacks
        Get
            Return _playbacks
        End Get
    End Property

    Public ReadOnly Property CurrentCue As Cue Implements IPlaybackManager.CurrentCue
        Get
            Return _currentCue
        End Get
    End Property

    Public Property ShouldEnforceHTR As Boolean Implements IPlaybackManager.ShouldEnforceHTR
        Get
            Return _shouldEnforceHTR
        End Get
        Set(value As Boolean)
            If value <> _shouldEnforceHTR Then
                _shouldEnforceHTR = value
                NotifyPropertyChanged("ShouldEnforceHTR")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read by Playback.CanExecuteGo. While this is true and IsHTR is false, every go is refused.
    ''' </summary>
    Public Property ShouldEnforcePlaybackHTR As Boolean Implements IPlaybackManager.ShouldEnforcePlaybackHTR
        Get
            Return _shouldEnforcePlaybackHTR
        End Get
        Set(value As Boolean)
            If value <> _shouldEnforcePlaybackHTR Then
                _shouldEnforcePlaybackHTR = value
                NotifyPropertyChanged("ShouldEnforcePlaybackHTR")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When true, a change of IsHTR from true to false soft-stops all playbacks.
    ''' </summary>
    Public Property ShouldEnforceReleaseToRun As Boolean Implements IPlaybackManager.ShouldEnforceReleaseToRun
        Get
            Return _shouldEnforceReleaseToRun
        End Get
        Set(value As Boolean)
            If value <> _shouldEnforceReleaseToRun Then
                _shouldEnforceReleaseToRun = value
                NotifyPropertyChanged("ShouldEnforceReleaseToRun")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The live hold-to-run state. Releasing it while enforced soft-stops the playbacks.
    ''' </summary>
    Public Property IsHTR As Boolean Implements IPlaybackManager.IsHTR
        Get
            Return _isHTR
        End Get
        Set(value As Boolean)
            If value <> _isHTR Then
                _isHTR = value
                NotifyPropertyChanged("IsHTR")
                ' Acts only on the falling edge, and only with release-to-run on. Setting IsHTR to
                ' false when it is already false does nothing.
                If Not _isHTR AndAlso _shouldEnforceReleaseToRun Then SoftStop()
            End If
        End Set
    End Property

    Public Property IsPlaybackStackingAllowed As Boolean Implements IPlaybackManager.IsPlaybackStackingAllowed
        Get
            Return _isPlaybackStackingAllowed
        End Get
        Set(value As Boolean)
            If value <> _isPlaybackStackingAllowed Then
                _isPlaybackStackingAllowed = value
                NotifyPropertyChanged("IsPlaybackStackingAllowed")
            End If
        End Set
    End Property

    Public Property IsResetPlaybackSpeedOnCueLoad As Boolean Implements IPlaybackManager.IsResetPlaybackSpeedOnCueLoad
        Get
            Return _isResetPlaybackSpeedOnCueLoad
        End Get
        Set(value As Boolean)
            If value <> _isResetPlaybackSpeedOnCueLoad Then
                _isResetPlaybackSpeedOnCueLoad = value
                NotifyPropertyChanged("IsResetPlaybackSpeedOnCueLoad")
            End If
        End Set
    End Property

    Public Property ConnectionProvider As ConnectionProviderBase Implements IPlaybackManager.ConnectionProvider
        Get
            Return _connectionProvider
        End Get
        Set(value As ConnectionProviderBase)
            If value IsNot _connectionProvider Then
                _connectionProvider = value
                ' Every playback gets the new provider. Existing connections are left as they are
                ' until they reconnect.
                For Each pb In _playbacks
                    pb.ConnectionProvider = value
                Next
                NotifyPropertyChanged("ConnectionProvider")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Connected only when every playback's hardware is connected.
    ''' </summary>
    Public ReadOnly Property ConnnectionStatus As ConnectionState Implements IPlaybackManager.ConnnectionStatus
        Get
            ' An empty set reads as Disconnected. With three playbacks of which two are connected,
            ' the result is also Disconnected.
            If _playbacks.Count > 0 AndAlso _playbacks.All(Function(pb) pb.ConnectionStatus = ConnectionState.Connected) Then
                Return ConnectionState.Connected
            End If
            Return ConnectionState.Disconnected
        End Get
    End Property
#End Region

#Region "Cue loading"
    Public Function CanLoadCue(cue As Cue) As Boolean Implements IPlaybackManager.CanLoadCue
        ' A Nothing cue can never be loaded.
        If cue Is Nothing Then Return False
        ' Without stacking a cue cannot be loaded while the current one runs.
        If Not _isPlaybackStackingAllowed AndAlso _currentCue IsNot Nothing AndAlso _currentCue IsNot cue AndAlso _currentCue.State.IsRunning Then Return False
        ' Reloading the current cue is allowed even while it runs. With stacking on, any cue may
        ' load over a running one.
        Return True
    End Function

    Public Function CanLoadNextCue() As Boolean Implements IPlaybackManager.CanLoadNextCue
        If _currentCue Is Nothing Then Return False
        ' A cue whose NextCue is itself is treated as the end of the list, so LoadNextCue does
        ' nothing.
        If _currentCue.NextCue Is _currentCue Then Return False
        Return CanLoadCue(_currentCue.NextCue)
    End Function

    Public Function CanLoadPreviousCue() As Boolean Implements IPlaybackManager.CanLoadPreviousCue
        If _currentCue Is Nothing Then Return False
        If _currentCue.PreviousCue Is _currentCue Then Return False
        Return CanLoadCue(_currentCue.PreviousCue)
    End Function

    ''' <summary>
    ''' Unloads the current cue unless it runs, then loads the cue, which arms its playback go
    ''' triggers.
    ''' </summary>
    Public Sub LoadCue(cue As Cue) Implements IPlaybackManager.LoadCue
        ' A refused load is logged and leaves the current cue and the playbacks untouched.
        If Not CanLoadCue(cue) Then
            ActivityLog.LogWarn(Me, $"Cannot load {cue}")
            Return
        End If
        ' A cue that has had a go keeps running; only one that never ran is unloaded.
        If _currentCue IsNot Nothing AndAlso _currentCue IsNot cue AndAlso Not _currentCue.State.IsRunning AndAlso
                Not _currentCue.GetChildrenOfType(Of PlaybackGoTrigger)().Any(Function(trig) trig.TriggerHappened) Then
            _currentCue.Unload()
        End If
        ' The current cue is set before cue.Load. The arming changes that Load causes on playbacks
        ' are then compared by HandlePlaybackPropertyChanged against the new cue.
        SetCurrentCue(cue)
        ' Speeds are reset before the load, so the new cue's go runs at full speed.
        If _isResetPlaybackSpeedOnCueLoad Then
            For Each pb In _playbacks
                pb.Speed = 100
            Next
        End If
        ActivityLog.LogInfo(Me, $"Loading {cue}")
        ' Load is called even when the cue is already current, which re-arms it.
        cue.Load()
    End Sub

    Public Sub LoadNextCue() Implements IPlaybackManager.LoadNextCue
        If CanLoadNextCue() Then LoadCue(_currentCue.NextCue)
    End Sub

    Public Sub LoadPreviousCue() Implements IPlaybackManager.LoadPreviousCue
        If CanLoadPreviousCue() Then LoadCue(_currentCue.PreviousCue)
    End Sub

    Public Sub UnloadCue() Implements IPlaybackManager.UnloadCue
        Dim cue As Cue = _currentCue
        If cue Is Nothing Then Return
        ' The current cue is cleared first. The disarming below then reaches
        ' HandlePlaybackPropertyChanged with no current cue, so unloading does not auto-advance to
        ' the next cue.
        SetCurrentCue(Nothing)
        For Each pb In _playbacks
            ' Only playbacks armed with this cue are disarmed; playbacks armed by another cue keep
            ' their trigger.
            If pb.LoadedCue Is cue Then pb.ArmedPlaybackGoTrigger = Nothing
        Next
        ' A running cue keeps going; only a cue that is not running is unloaded.
        If Not cue.State.IsRunning Then cue.Unload()
    End Sub

    Private Sub SetCurrentCue(cue As Cue)
        If cue IsNot _currentCue Then
            _currentCue = cue
            NotifyPropertyChanged("CurrentCue")
        End If
    End Sub
#End Region

#Region "Playbacks"
    Public Function GetPlaybackByNumber(number As Integer) As Playback Implements IPlaybackManager.GetPlaybackByNumber
        ' Returns the first playback with that number, or Nothing if none has it.
        Return _playbacks.FirstOrDefault(Function(pb) pb.Number = number)
    End Function

    ''' <summary>
    ''' Adds a playback with the next free number.
    ''' </summary>
    Public Function AddPlayback() As Playback Implements IPlaybackManager.AddPlayback
        Dim newPlayback As New Playback(Me)
        ' Finds the lowest free number from 1 upward. With playbacks 1, 2 and 4 present, the new
        ' one gets 3.
        Dim number As Integer = 1
        Do While GetPlaybackByNumber(number) IsNot Nothing
            number += 1
        Loop
        newPlayback.Number = number
        ' Adding raises CollectionChanged, which hooks the new playback's property and
        ' connection-lost events.
        _playbacks.Add(newPlayback)
        Return newPlayback
    End Function

    Public Sub RemovePlayback(pbNumber As Integer) Implements IPlaybackManager.RemovePlayback
        Dim pb = GetPlaybackByNumber(pbNumber)
        If pb Is Nothing Then Return
        ' The hardware is disconnected before removal. Removal then unhooks the manager's handlers
        ' through CollectionChanged.
        pb.DisconnectFromHardware()
        _playbacks.Remove(pb)
    End Sub

    Public Sub ConnectPlaybacks() Implements IPlaybackManager.ConnectPlaybacks
        For Each pb In _playbacks
            pb.ConnectToHardware()
        Next
        ' ConnnectionStatus is computed, so it is notified once after all the connect attempts.
        NotifyPropertyChanged("ConnnectionStatus")
    End Sub

    Public Sub ConnectPlaybacks(playbackIds As List(Of Integer)) Implements IPlaybackManager.ConnectPlaybacks
        ' Numbers that match no playback are skipped silently.
        For Each id In playbackIds
            Dim pb = GetPlaybackByNumber(id)
            If pb IsNot Nothing Then pb.ConnectToHardware()
        Next
        NotifyPropertyChanged("ConnnectionStatus")
    End Sub

    Public Sub DisconnectPlaybacks() Implements IPlaybackManager.DisconnectPlaybacks
        For Each pb In _playbacks
            pb.DisconnectFromHardware()
        Next
        NotifyPropertyChanged("ConnnectionStatus")
    End Sub

    Public Sub PlaybacksHandshake() Implements IPlaybackManager.PlaybacksHandshake
        For Each pb In _playbacks
            ' Only playbacks that already have hardware take part. Each one sends its own number
            ' and color.
            If pb.PlaybackHardware IsNot Nothing Then pb.PlaybackHardware.Handshake(pb.Number, pb.Color)
        Next
    End Sub

    Public Sub SoftStop() Implements IPlaybackManager.SoftStop
        ' The loop walks a copy of the set, so changes made during the stop cannot break the
        ' iteration.
        For Each pb In _playbacks.ToList()
            pb.SoftStop()
        Next
    End Sub

    Public Sub HandlePlaybackConnectionLost(sender As Playback) Implements IPlaybackManager.HandlePlaybackConnectionLost
        ActivityLog.LogWarn(Me, $"{sender} lost its hardware connection")
        RaiseEvent PlaybackHardwareConnectionLost(sender)
    End Sub

    ''' <summary>
    ''' Clears the playbacks and the current cue for a new or loaded show.
    ''' </summary>
    Public Sub Clear()
        ' The current cue is dropped without being unloaded. Each playback is then disconnected
        ' and removed, and each removal unhooks its handlers.
        SetCurrentCue(Nothing)
        For Each pb In _playbacks.ToList()
            pb.DisconnectFromHardware()
            _playbacks.Remove(pb)
        Next
    End Sub
#End Region

#Region "Playback events"
    Private Sub HandlePlaybacksCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _playbacks.CollectionChanged
        ' Handles added and removed items in the same event, so a replace both unhooks the old
        ' playback and hooks the new one.
        If e.NewItems IsNot Nothing Then
            For Each pb As Playback In e.NewItems
                AddHandler pb.PropertyChanged, AddressOf HandlePlaybackPropertyChanged
                AddHandler pb.PlaybackHardwareConnectionLost, AddressOf HandlePlaybackConnectionLost
            Next
        End If
        If e.OldItems IsNot Nothing Then
            For Each pb As Playback In e.OldItems
                RemoveHandler pb.PropertyChanged, AddressOf HandlePlaybackPropertyChanged
                RemoveHandler pb.PlaybackHardwareConnectionLost, AddressOf HandlePlaybackConnectionLost
            Next
        End If
    End Sub

    ''' <summary>
    ''' A go uses up a playback's armed trigger. When no playback holds a trigger of the current
    ''' cue any more, the next cue is loaded.
    ''' </summary>
    Private Sub HandlePlaybackPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' Only arming changes can advance the cue; every other property change is ignored.
        If e.PropertyName <> "ArmedPlaybackGoTrigger" Then Return
        Dim pb = DirectCast(sender, Playback)
        ' Only a disarm counts, since a playback being re-armed returns here. Without a current
        ' cue there is nothing to advance from.
        If pb.ArmedPlaybackGoTrigger IsNot Nothing OrElse _currentCue Is Nothing Then Return
        ' The current cue must be running, loaded or complete to advance from it.
        If Not _currentCue.State.IsRunning AndAlso Not _currentCue.State.IsLoaded AndAlso Not _currentCue.State.IsComplete Then Return
        ' Example: the current cue arms playbacks 1 and 2. The go on 1 clears its trigger, but
        ' playback 2 still shows the cue, so the handler returns. The go on 2 clears the last
        ' trigger, and the next cue loads.
        If _playbacks.Any(Function(other) other.LoadedCue Is _currentCue) Then Return
        ' With stacking off, a running current cue blocks this advance through CanLoadCue.
        If CanLoadNextCue() Then LoadNextCue()
    End Sub
#End Region

End Class
