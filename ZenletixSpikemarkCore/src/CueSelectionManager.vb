' Tracks the cue loaded for the go buttons (CurrentCue) and a separately selected cue, and clears
' or replaces them when cues are removed from the cue collection. It also re-raises property
' changes from the show and the playback manager as its own notifications. Loading a cue unloads
' the previous current cue unless it is running, makes the new cue current, then hands it to the
' playback manager. A threading timer started in the constructor refreshes each cue's remaining
' time every 500 ms on a thread-pool thread.
Imports Zenletix.Logging
Imports Zenletix.SpikemarkCore.Persistence.V2.Models

Public Class CueSelectionManager
    Inherits BaseComponent
    Implements ICueSelectionManager

#Region "Class Variables"
    Private Const CUE_COUNTDOWN_TIMER_PERIOD As Integer = 500
    Private ReadOnly _show As Show
    ''' <summary>
    ''' Held in a field so the timer stays reachable, because an unreferenced System.Threading.Timer
    ''' can be garbage collected and stop firing.
    ''' </summary>
    Private _cueCountDownUpdateTimer As System.Threading.Timer
    Private ReadOnly _cueSource As CueCollection
    Private ReadOnly _stagehandSource As StagehandCollection
    Private ReadOnly _playbackManager As IPlaybackManager
    ''' <summary>
    ''' The cue shown by SelectedString and targeted by the go-button navigation. It is separate
    ''' from _selectedCue, which changes only through SelectedCue and on cue removal.
    ''' </summary>
    Private _currentCue As Cue
    Private _selectedCue As Cue


    Private _isSimulating As Boolean = False
#End Region

#Region "Events"
    Public Event SelectionChanged As ISelectionManager.SelectionChangedEventHandler Implements ISelectionManager.SelectionChanged
#End Region

#Region "Constructors"
    Public Sub New(cueSource As CueCollection,
                   stagehandSource As StagehandCollection,
                   s As Show,
                   playbackManager As IPlaybackManager)
        _show = s
        _cueSource = cueSource
        _stagehandSource = stagehandSource
        _playbackManager = playbackManager


        AddHandler _cueSource.CueAdded, AddressOf HandleCueAdded
        AddHandler _cueSource.CueRemoved, AddressOf HandleCueRemoved
        AddHandler _show.PropertyChanged, AddressOf HandleShowPropertyChanged
        AddHandler _playbackManager.PropertyChanged, AddressOf HandlePlaybackManagerPropertyChanged
        InitCueCountdownTimer()
    End Sub
#End Region
    Public ReadOnly Property PlaybackManager As IPlaybackManager
        Get
            Return _playbackManager
        End Get
    End Property
    Private Sub HandlePlaybackManagerPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Relays the playback manager's CurrentCue change under the same property name, although
        ' _currentCue itself is not touched here.
        If e.PropertyName = "CurrentCue" Then
            NotifyPropertyChanged("CurrentCue")
        End If
    End Sub

#Region "Public Properties"
    Public Property CurrentCue As Cue
        Get
            Return _currentCue
        End Get
        Set(ByVal Value As Cue)
            ' This is a reference comparison, so assigning the cue that is already current raises
            ' no notifications. SelectedString is notified too because its text is derived from
            ' _currentCue.
            If Value IsNot _currentCue Then
                _currentCue = Value

                NotifyPropertyChanged("CurrentCue")
                NotifyPropertyChanged("SelectedString")

            End If
        End Set
    End Property

    Public Property SelectedCue As Cue Implements ICueSelectionManager.SelectedCue
        Get
            Return _selectedCue
        End Get
        Set(ByVal value As Cue)
            If value IsNot _selectedCue Then
                _selectedCue = value

                NotifyPropertyChanged("SelectedCue")

            End If
        End Set
    End Property

    Public Property IsSimulating As Boolean Implements ICueSelectionManager.IsSimulating
        Get
            Return _isSimulating
        End Get
        Set(value As Boolean)
            If value <> _isSimulating Then
                _isSimulating = value
                'hold AutoReconnect Show flag so when disconnect happens nothing tries to automatically reconnect 
                _show.IsAutoReconnectEnabled = False
                ' Each stagehand is disconnected before its IsSimulating flag is set, and this all
                ' happens while auto-reconnect is held off.
                For Each s As Stagehand In _stagehandSource
                    s.Connection.Disconnect()
                    s.IsSimulating = _isSimulating
                Next
                _show.IsAutoReconnectEnabled = True
                NotifyPropertyChanged("IsSimulating")
                Dim msg = If(value, "Switching to simulator", "Switching to live mode")
                Logging.ActivityLog.LogInfo(Me, msg)
            End If
        End Set
    End Property

    Public ReadOnly Property IsRunOnlyMode As Boolean Implements ICueSelectionManager.IsRunOnlyMode
        Get
            Return _show.RunOnlyMode
        End Get
    End Property

    Public ReadOnly Property SelectedString() As String Implements ISelectionManager.SelectedString
        Get
            'if no current cue then show nothing
            If _currentCue Is Nothing Then
                Return ""
            Else
                Return _currentCue.ToString
            End If
        End Get
    End Property
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' The cue must not be Nothing, because its CueNumber is read for the log line before anything
    ''' else happens.
    ''' </summary>
    Public Sub LoadCueForGoButtons(cue As Cue) Implements ICueSelectionManager.LoadCueForGoButtons

        ActivityLog.LogInfo(Me, $"Loading Cue #{cue.CueNumber}")
        If CurrentCue IsNot Nothing Then
            ' A running cue is left loaded so it keeps running. A cue that is not running is
            ' unloaded before it is replaced.
            If Not CurrentCue.State.IsRunning Then CurrentCue.Unload()
        End If
        ' Setting the property raises the CurrentCue and SelectedString notifications before the
        ' playback manager loads the cue.
        CurrentCue = cue

        _playbackManager.LoadCue(cue)
    End Sub

    Public Function IsAnyCueFaulted() As Boolean Implements ICueSelectionManager.IsAnyCueFaulted
        ' Scans a list snapshot of the collection rather than the live collection.
        Dim cues As List(Of Cue) = _cueSource.ToList
        Return cues.Any(Function(c) c.State.IsFaulted)
    End Function

    Public Function GetRunningCues() As IEnumerable(Of OldMovement) Implements ICueSelectionManager.GetRunningCues
        ' Keeps only running cues and orders them ascending by CueNumber, so cues numbered 3 and 1
        ' come back as 1 then 3.
        Return CType(_cueSource.Where(Function(c) c.State.IsRunning).OrderBy(Function(c) c.CueNumber).ToList, IEnumerable(Of OldMovement))
    End Function

    Public Sub ClearCueManger()
        CurrentCue = Nothing
        SelectedCue = Nothing
    End Sub

    Public Function GetMovementsToRestoreCue(cue As Cue) As List(Of IGoable) Implements ICueSelectionManager.GetMovementsToRestoreCue
        Dim prev = cue.PreviousCue
        Return New List(Of IGoable)


    End Function
    ''' <summary>
    ''' A selection that is not a Cue is ignored completely: the current cue stays the same and no
    ''' SelectionChanged event is raised.
    ''' </summary>
    Public Sub SetCurrentSelection(selected As Object) Implements ISelectionManager.SetCurrentSelection
        Dim relCue As Cue = TryCast(selected, Cue)

        If relCue IsNot Nothing Then
            CurrentCue = relCue
            RaiseEvent SelectionChanged(selected)
        End If
    End Sub

    Public Sub LoadNextForGoButton() Implements ISelectionManager.LoadNextForGoButton
        If CurrentCue IsNot Nothing Then
            ' Navigation is relative to the current cue and does nothing when no cue is current.
            LoadCueForGoButtons(CurrentCue.NextCue)
        End If
    End Sub
    Public Sub LoadPreviousForGoButton() Implements ISelectionManager.LoadPreviousForGoButton
        If CurrentCue IsNot Nothing Then
            LoadCueForGoButtons(CurrentCue.PreviousCue)
        End If
    End Sub
    Public Sub LoadCurrentForGoButton() Implements ISelectionManager.LoadCurrentForGoButton
        If CurrentCue IsNot Nothing Then
            ' This reloads the same cue. If that cue is not running, it is unloaded and then
            ' loaded again by the playback manager, and the CurrentCue setter raises nothing
            ' because the reference does not change.
            LoadCueForGoButtons(_currentCue)
        End If
    End Sub
    Public Function IsCurrentSelectionSet() As Boolean Implements ISelectionManager.IsCurrentSelectionSet
        Return (_currentCue IsNot Nothing)
    End Function
#End Region

#Region "Cue Timing Update"
    Private Sub InitCueCountdownTimer()
        ' A due time of 0 makes the first tick run immediately, followed by one tick every
        ' CUE_COUNTDOWN_TIMER_PERIOD ms. Each tick loops over an array copy, so cues added or
        ' removed during the loop do not disturb the enumeration.
        _cueCountDownUpdateTimer = New System.Threading.Timer(Sub(state)
                                                                  Dim myCuesCopy() As Cue = _cueSource.ToArray
                                                                  For Each myCue In myCuesCopy
                                                                      myCue.UpdateTimeRemaining()
                                                                  Next
                                                                  Return
                                                              End Sub, Nothing, 0, CUE_COUNTDOWN_TIMER_PERIOD)
    End Sub

#End Region

#Region "SelectionManage Handlers"
    Private Sub HandleCueRemoved(cue As Cue)
        ' When the selected cue is removed, selection falls back to the first cue left in the
        ' collection, or Nothing if the collection is empty. When the current cue is removed, it
        ' is cleared rather than replaced.
        If cue Is SelectedCue Then
            SelectedCue = _cueSource.FirstOrDefault
        End If
        If cue Is CurrentCue Then
            CurrentCue = Nothing
        End If
    End Sub

    Private Sub HandleCueAdded(cue As Cue)

    End Sub
#End Region
#Region "Show Handlers"
    Private Sub HandleShowPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Re-raised as IsRunOnlyMode because that property reads directly from the show's
        ' RunOnlyMode.
        If e.PropertyName = "RunOnlyMode" Then
            NotifyPropertyChanged("IsRunOnlyMode")

        End If
    End Sub

#End Region
End Class
