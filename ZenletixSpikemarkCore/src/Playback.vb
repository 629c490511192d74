Imports ZENLETIX.DataStructures
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkCore.SpikemarkActions

''' <summary>
''' One go button. Loading a cue arms the cue's PlaybackGoTrigger for this playback; Go fires the
''' armed trigger, which then runs its sequence. Playbacks are ordered by Number.
''' </summary>
<ExposeToAction()>
Public Class Playback
    Inherits PersistableComponent
    Implements IPlayback, IComparable(Of Playback)

    Private Const DEFAULT_PLAYBACK_COLOR As String = "#4d4d4d"
    ''' <summary>
    ''' Starting speed of a new playback. LoadCue resets speed with the literal 100, not with this
    ''' constant.
    ''' </summary>
    Private Const DEFAULT_SPEED As Integer = 100

#Region "Events"
    ''' <summary>
    ''' Raised by HandleConnectionPropertyChanged when the connection's Status turns Disconnected.
    ''' PlaybackManager hooks this event when the playback enters its set and then forwards it.
    ''' </summary>
    Public Event PlaybackHardwareConnectionLost(sender As Playback) Implements IPlayback.PlaybackHardwareConnectionLost
    ''' <summary>
    ''' Raised by Go after the armed sequence joins ActiveSequences but before the armed trigger is
    ''' cleared. Handlers therefore still see ArmedPlaybackGoTrigger set.
    ''' </summary>
    Public Event PlaybackGoExecuted(sender As Playback) Implements IPlayback.PlaybackGoExecuted
    ''' <summary>
    ''' Raised after every active sequence has been asked to soft-stop, even when the list is empty.
    ''' </summary>
    Public Event PlaybackStopExecuted(sender As Playback) Implements IPlayback.PlaybackStopExecuted
#End Region

#Region "Fields"
    ''' <summary>
    ''' May be Nothing. In that case CanExecuteGo always allows a go, and no connection provider is
    ''' taken at construction.
    ''' </summary>
    Private ReadOnly _playbackManager As IPlaybackManager
    Private ReadOnly _activeSequences As New UniqueObservableList(Of Sequence)
    Private _armedPlaybackGoTrigger As PlaybackGoTrigger
    Private _color As String = DEFAULT_PLAYBACK_COLOR
    ''' <summary>
    ''' Created by the first ConnectToHardware and set back to Nothing by DisconnectFromHardware.
    ''' </summary>
    Private _connection As IConnection
    ''' <summary>
    ''' Copied from the manager here. Later changes arrive through the manager's ConnectionProvider
    ''' setter, which pushes the new provider to each playback.
    ''' </summary>
    Private _connectionProvider As ConnectionProviderBase
    ''' <summary>
    ''' Number is the sort key in CompareTo, the lookup key in GetPlaybackByNumber, and the key
    ''' passed to the connection provider for address lookup and connection creation.
    ''' </summary>
    Private _number As Integer
    Private _playbackHardware As PlaybackEventHandlerBase
    Private _speed As Integer = DEFAULT_SPEED
#End Region

#Region "Construction"
    Public Sub New(playbackManager As IPlaybackManager)
        _playbackManager = playbackManager
        If _playbackManager IsNot Nothing Then _connectionProvider = _playbackManager.ConnectionProvider
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property PlaybackManager As IPlaybackManager Implements IPlayback.PlaybackManager
        Get
            Return _playbackManager
        End Get
    End Property

    ''' <summary>
    ''' Sequences started by this playback's go. Finished ones are dropped on the next go.
    ''' </summary>
    Public ReadOnly Property ActiveSequences As UniqueObservableList(Of Sequence) Implements IPlayback.ActiveSequences
        Get
            Return _activeSequences
        End Get
    End Property

    ''' <summary>
    ''' The trigger the next go fires. A loading cue sets it; a go uses it up.
    ''' </summary>
    Public Property ArmedPlaybackGoTrigger As PlaybackGoTrigger Implements IPlayback.ArmedPlaybackGoTrigger
        Get
            Return _armedPlaybackGoTrigger
        End Get
        Set(value As PlaybackGoTrigger)
            ' The comparison is by reference, so re-arming the same trigger raises nothing.
            ' LoadedCue and LoadedCueNumber derive from the trigger, so they are notified too.
            ' PlaybackManager listens for "ArmedPlaybackGoTrigger" to decide when to advance to
            ' the next cue.
            If value IsNot _armedPlaybackGoTrigger Then
                _armedPlaybackGoTrigger = value
                NotifyPropertyChanged("ArmedPlaybackGoTrigger")
                NotifyPropertyChanged("LoadedCue")
                NotifyPropertyChanged("LoadedCueNumber")
            End If
        End Set
    End Property

    Public Property Number As Integer Implements IPlayback.Number
        Get
            Return _number
        End Get
        Set(value As Integer)
            ' Number and Color set IsDirty, so their changes count as show edits. Speed and the
            ' connection properties do not.
            If value <> _number Then
                _number = value
                IsDirty = True
                NotifyPropertyChanged("Number")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Percentage of the programmed motor speeds, 100 by default.
    ''' </summary>
    <ExposeToAction(DisplayName:="Speed", IsInt:=True, MinIntValue:=0, MaxIntValue:=100)>
    Public Property Speed As Integer Implements IPlayback.Speed
        Get
            Return _speed
        End Get
        Set(value As Integer)
            ' Only the lower bound is enforced here: -5 is stored as 0, while 150 is stored
            ' unchanged.
            If value < 0 Then value = 0
            If value <> _speed Then
                _speed = value
                NotifyPropertyChanged("Speed")
            End If
        End Set
    End Property

    Public Property Color As String Implements IPlayback.Color
        Get
            Return _color
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between them
            ' raises no change.
            If value <> _color Then
                _color = value
                IsDirty = True
                NotifyPropertyChanged("Color")
            End If
        End Set
    End Property

    Public Property LoadedCue As Cue Implements IPlayback.LoadedCue
        Get
            ' The loaded cue is derived from the armed trigger's head. It is Nothing when nothing
            ' is armed or when the head is not a Cue.
            If _armedPlaybackGoTrigger Is Nothing Then Return Nothing
            Return TryCast(_armedPlaybackGoTrigger.GetHead(), Cue)
        End Get
        Set(value As Cue)
            ' Nothing disarms the playback directly. A cue is instead armed through its own
            ' PlaybackGoTrigger for this playback; if the cue has no such trigger, the current
            ' arming is left as it is.
            If value Is Nothing Then
                ArmedPlaybackGoTrigger = Nothing
                Return
            End If
            Dim trigger = value.GetChildrenOfType(Of PlaybackGoTrigger)().FirstOrDefault(Function(trig) trig.Playback Is Me)
            If trigger IsNot Nothing Then trigger.Load()
        End Set
    End Property

    Public ReadOnly Property LoadedCueNumber As String Implements IPlayback.LoadedCueNumber
        Get
            ' Reads as an empty string when no cue is loaded, for display.
            Dim cue As Cue = LoadedCue
            If cue Is Nothing Then Return ""
            Return cue.CueNumber.ToString()
        End Get
    End Property

    Public ReadOnly Property ContainsFaults As Boolean Implements IPlayback.ContainsFaults
        Get
            Dim cue As Cue = LoadedCue
            ' Only the loaded cue's state counts; a cue that is not loaded never makes this true.
            Return cue IsNot Nothing AndAlso cue.State.IsFaulted
        End Get
    End Property

    Public Property Connection As IConnection Implements IPlayback.Connection
        Get
            Return _connection
        End Get
        Set(value As IConnection)
            ' ConnectionStatus is computed from _connection, so it is notified together with
            ' Connection.
            If value IsNot _connection Then
                _connection = value
                NotifyPropertyChanged("Connection")
                NotifyPropertyChanged("ConnectionStatus")
            End If
        End Set
    End Property

    Public Property ConnectionProvider As ConnectionProviderBase Implements IPlayback.ConnectionProvider
        Get
            Return _connectionProvider
        End Get
        Set(value As ConnectionProviderBase)
            ' Only the reference is stored. An existing connection keeps running on the old
            ' provider until DisconnectFromHardware clears it.
            If value IsNot _connectionProvider Then
                _connectionProvider = value
                NotifyPropertyChanged("ConnectionProvider")
            End If
        End Set
    End Property

    Public ReadOnly Property ConnectionStatus As ConnectionState Implements IPlayback.ConnectionStatus
        Get
            ' A playback that has no connection reads as Disconnected.
            ' PlaybackManager.ConnnectionStatus then reports the whole set as not connected.
            If _connection Is Nothing Then Return ConnectionState.Disconnected
            Return _connection.Status
        End Get
    End Property

    ''' <summary>
    ''' The console manager's AutoConnect setting, which it passes on to each playback.
    ''' </summary>
    Public Property AutoConnect As Boolean

    Public Property PlaybackHardware As PlaybackEventHandlerBase Implements IPlayback.PlaybackHardware
        Get
            Return _playbackHardware
        End Get
        Set(value As PlaybackEventHandlerBase)
            If value IsNot _playbackHardware Then
                _playbackHardware = value
                NotifyPropertyChanged("PlaybackHardware")
            End If
        End Set
    End Property
#End Region

#Region "Go and stop"
    ''' <summary>
    ''' Go is refused while hold-to-run is enforced for playbacks and not held.
    ''' </summary>
    Public Function CanExecuteGo() As Boolean Implements IPlayback.CanExecuteGo
        ' Without a manager there is no hold-to-run rule, so go is allowed.
        If _playbackManager Is Nothing Then Return True
        ' Only the playback hold-to-run flag is consulted here; ShouldEnforceHTR plays no part in
        ' this check.
        If _playbackManager.ShouldEnforcePlaybackHTR AndAlso Not _playbackManager.IsHTR Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Fires the armed trigger and uses it up, so the next go waits for the next loaded cue.
    ''' </summary>
    Public Sub Go() Implements IPlayback.Go
        Dim armedTrigger = _armedPlaybackGoTrigger
        ' A trigger that is armed but not in its running state is treated the same as having no
        ' cue loaded.
        If armedTrigger Is Nothing OrElse Not armedTrigger.State.IsRunning Then
            ActivityLog.LogInfo(Me, "Go ignored: no cue loaded")
            Return
        End If
        If Not CanExecuteGo() Then
            ActivityLog.LogInfo(Me, "Go refused: hold to run is not held")
            Return
        End If
        ActivityLog.LogInfo(Me, $"Go {armedTrigger}")
        ' Finished sequences are pruned before the new one is added, so the list holds only live
        ' sequences plus this go's sequence.
        ClearNonRunningFromActiveSequences()
        ' Only executees that are a Sequence are tracked for SoftStop. Nothing in this method
        ' calls the trigger directly; handlers of PlaybackGoExecuted receive only the playback.
        Dim seq As Sequence = TryCast(armedTrigger.Executee, Sequence)
        If seq IsNot Nothing AndAlso Not _activeSequences.Contains(seq) Then _activeSequences.Add(seq)
        RaiseEvent PlaybackGoExecuted(Me)
        ' Clearing the trigger raises the ArmedPlaybackGoTrigger change. PlaybackManager uses that
        ' change to load the next cue once every playback of the current cue has had its go.
        If _armedPlaybackGoTrigger Is armedTrigger Then ArmedPlaybackGoTrigger = Nothing
    End Sub

    ''' <summary>
    ''' Soft-stops every sequence this playback started.
    ''' </summary>
    Public Sub SoftStop() Implements IPlayback.SoftStop
        ActivityLog.LogInfo(Me, "Soft stop")
        ' The loop walks a copy of the list. SoftStop does not remove anything; stopped sequences
        ' leave only on the next go or ClearNonRunningFromActiveSequences.
        For Each seq In _activeSequences.ToList()
            seq.SoftStop()
        Next
        RaiseEvent PlaybackStopExecuted(Me)
    End Sub

    Public Sub ClearNonRunningFromActiveSequences() Implements IPlayback.ClearNonRunningFromActiveSequences
        For Each seq In _activeSequences.ToList()
            ' Complete, idle and faulted sequences are dropped; a sequence in any other state
            ' stays.
            If seq.State.IsComplete OrElse seq.State.IsIdle OrElse seq.State.IsFaulted Then _activeSequences.Remove(seq)
        Next
    End Sub

    ''' <summary>
    ''' Drops the sequences of quick cues that have finished from this playback.
    ''' </summary>
    Public Sub ClearQuickCues()
        ClearNonRunningFromActiveSequences()
    End Sub
#End Region

#Region "Hardware"
    ''' <summary>
    ''' Exits at once if there is no provider or the provider maps no address to Number. The first
    ''' call creates and wires the connection; every call then ends with Connect.
    ''' </summary>
    Public Sub ConnectToHardware() Implements IPlayback.ConnectToHardware
        ' As for the console controls, a playback with no port mapped makes no connect attempt.
        If _connectionProvider Is Nothing OrElse String.IsNullOrEmpty(_connectionProvider.GetAddressForComponent(Number)) Then Return
        ' The connection and its wiring are built once. Later calls reuse the existing connection
        ' and only call Connect again.
        If _connection Is Nothing Then
            Connection = _connectionProvider.GetNewConnection(Number)
            ' The provider may return no connection. The playback then stays unconnected with no
            ' handlers attached.
            If _connection Is Nothing Then Return
            AddHandler _connection.PropertyChanged, AddressOf HandleConnectionPropertyChanged
            ' The console hardware reads the port's messages, writes to it and heartbeats it on every poll.
            Dim hardware = If(TryCast(_playbackHardware, ConsolePlaybackEventHandler), New ConsolePlaybackEventHandler(Me))
            hardware.SendMsg = AddressOf _connection.IssueRequest
            AddHandler _connection.ResponseReceived, AddressOf hardware.HandleMessage
            PlaybackHardware = hardware
            Dim heartbeat As New ConnectionPoller(_connection, Function() hardware.GetHeartbeatMessages().ToArray())
        End If
        ' Reached both for a freshly built connection and for an existing one.
        If _connection IsNot Nothing Then _connection.Connect()
    End Sub

    Public Sub DisconnectFromHardware() Implements IPlayback.DisconnectFromHardware
        ' The status handler is removed before Disconnect. As a result, the Disconnected status
        ' caused by a deliberate disconnect does not raise PlaybackHardwareConnectionLost.
        ' PlaybackHardware is kept, and the next ConnectToHardware reuses it.
        If _playbackHardware IsNot Nothing Then _playbackHardware.Disconnect()
        If _connection IsNot Nothing Then
            RemoveHandler _connection.PropertyChanged, AddressOf HandleConnectionPropertyChanged
            _connection.Disconnect()
        End If
        ' Setting the property raises the Connection and ConnectionStatus notifications. The next
        ' ConnectToHardware then builds a new connection.
        Connection = Nothing
    End Sub

    Public Sub ReconnectToHardware() Implements IPlayback.ReconnectToHardware
        ' Disconnect clears _connection, so the ConnectToHardware call that follows creates and
        ' wires a fresh connection.
        DisconnectFromHardware()
        ConnectToHardware()
    End Sub

    Private Sub HandleConnectionPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' Only Status changes matter; any other connection property change is ignored.
        If e.PropertyName <> "Status" Then Return
        NotifyPropertyChanged("ConnectionStatus")
        ' Any change that leaves the connection Disconnected counts as a lost connection while the
        ' handler is attached.
        If _connection IsNot Nothing AndAlso _connection.Status = ConnectionState.Disconnected Then
            RaiseEvent PlaybackHardwareConnectionLost(Me)
        End If
    End Sub
#End Region

#Region "Comparison"
    Public Function CompareTo(other As Playback) As Integer Implements IPlayback.CompareTo, IComparable(Of Playback).CompareTo
        ' Nothing sorts before every playback. Otherwise playbacks sort by Number ascending: 2
        ' against 5 gives a negative result.
        If other Is Nothing Then Return 1
        Return Number.CompareTo(other.Number)
    End Function

    Public Overrides Function ToString() As String Implements IPlayback.ToString
        Return $"Playback {Number}"
    End Function
#End Region

End Class
