' A WPF view model over a ConsoleManager that mirrors each Playback of its playback manager as a
' PlaybackControlVM and rolls their connection states, together with the console controls' state,
' into summary properties. The constructor builds the playback view models, then subscribes to the
' playback collection, the controls manager and the playback manager, so that later changes arrive
' through the handlers. Status flows one way: a playback view model change rebuilds the per-status
' text and the combined playback state, and the PlaybacksConnectionStatus setter then recomputes
' the overall console status. Settings such as HTR and release-to-run are passed straight through
' to the playback manager, and are re-announced when the manager changes them itself.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels
Public Class ConsoleManagerVM
    Inherits BaseViewModel


#Region "===================================== Fields =============================================="

    ''' <summary>
    ''' The console whose PlaybackManager and ConsoleControlsManager are read once in the
    ''' constructor; the two fields below keep those references and carry all event subscriptions.
    ''' </summary>
    Private _backingConsole As ConsoleManager
    Private _playbackManager As IPlaybackManager
    Private _consoleControls As IConsoleControlsManager

    ''' <summary>
    ''' Set only while the modal settings dialog is open, so a second request can bring the existing
    ''' window forward instead of opening another.
    ''' </summary>
    Private _settingsWindow As ShowstopperConsoleSettingsDialog

    ''' <summary>
    ''' One view model per Playback in the playback manager, kept in step by the collection
    ''' handlers; each entry is subscribed to HandlePlaybackVMPropertyChanged while it is in the
    ''' list.
    ''' </summary>
    Private _playbacks As ObservableCollection(Of PlaybackControlVM)
    Private _cueCmds As Commands.CueCommands.CueCommands

    ''' <summary>
    ''' Cached results of the status calculations below; setters compare against them so unchanged
    ''' values raise no notifications.
    ''' </summary>
    Private _playbacksConnectionStatus As ConnectionState
    Private _consoleConnectionStatus As String
    Private _estopIdError As String
    Private _playbackConnectionStatuses As String

#End Region


#Region "===================================== Constructors ========================================"

    Public Sub New(consoleManager As ConsoleManager, cueCmds As Commands.CueCommands.CueCommands)
        MyBase.New()
        _backingConsole = consoleManager
        _playbackManager = _backingConsole.PlaybackManager
        _consoleControls = _backingConsole.ConsoleControlsManager
        _cueCmds = cueCmds

        _playbacks = New ObservableCollection(Of PlaybackControlVM)
        ' create desired number of playbacks
        For Each playback As Playback In _playbackManager.Playbacks
            Dim newPlaybackVM As New PlaybackControlVM(playback, _cueCmds)
            _playbacks.Add(newPlaybackVM)
            AddHandler newPlaybackVM.PropertyChanged, AddressOf HandlePlaybackVMPropertyChanged
        Next

        ' Subscriptions are made after the initial view models exist, so later changes arrive as
        ' deltas against a list that already matches the manager.
        AddHandler _playbackManager.Playbacks.CollectionChanged, AddressOf HandlePlaybackCollectionChanged
        AddHandler _consoleControls.PropertyChanged, AddressOf HandleConsoleControlsChanged
        AddHandler _playbackManager.PropertyChanged, AddressOf HandlePlaybackManagerPropertyChanged

        ' Commands must exist before the view is bound to this object.
        InitializeCommands()

        GenerateConnectionStatusList()

        ' The playback total must be computed before the console status, because
        ' CalculateConsoleConnectionStatus reads PlaybacksConnectionStatus.
        CalculateTotalPlaybackStatus()

        ' Called explicitly because the PlaybacksConnectionStatus setter skips recalculation when
        ' the computed total equals the field's current value, which would leave
        ' ConsoleConnectionStatus unset.
        CalculateConsoleConnectionStatus()
    End Sub

#End Region


#Region "===================================== Public Properties ========================================"

    Public Property ConsoleManager As ConsoleManager
        Get
            Return _backingConsole
        End Get
        Set(ByVal value As ConsoleManager)
            ' Replaces only the console reference; the playback and controls managers captured in
            ' the constructor, and their subscriptions, stay as they were.
            _backingConsole = value
        End Set
    End Property

    Public ReadOnly Property ConsoleControlsConnectionStatusString As String
        Get
            Return _consoleControls.ConnectionStatus.ToString()
        End Get
    End Property

    Public Property PlaybacksConnectionStatus As ConnectionState
        Get
            Return _playbacksConnectionStatus
        End Get
        Set(ByVal value As ConnectionState)
            ' On a change both the enum and its string form are announced, then the console status
            ' is recomputed since it depends on this value.
            If (value <> _playbacksConnectionStatus) Then
                _playbacksConnectionStatus = value
                NotifyPropertyChanged("PlaybacksConnectionStatusString")
                NotifyPropertyChanged("PlaybacksConnectionStatus")
                CalculateConsoleConnectionStatus()
            End If
        End Set
    End Property

    Public ReadOnly Property PlaybacksConnectionStatusString As String
        Get
            Return PlaybacksConnectionStatus.ToString
        End Get
    End Property

    Public Property ConsoleConnectionStatus As String
        Get
            Return _consoleConnectionStatus
        End Get
        Set(ByVal value As String)
            If (value <> _consoleConnectionStatus) Then
                _consoleConnectionStatus = value
                NotifyPropertyChanged("ConsoleConnectionStatus")
            End If
        End Set
    End Property

    Public Property AutoConnect As Boolean
        Get
            Return _backingConsole.AutoConnect
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change is logged, persisted through SaveAutoConnectSettingToRegistry and
            ' announced.
            If value <> _backingConsole.AutoConnect Then
                ActivityLog.LogInfo(Me, $"Console AutoConnect set to {value}.")
                _backingConsole.AutoConnect = value
                _backingConsole.SaveAutoConnectSettingToRegistry()
                NotifyPropertyChanged("AutoConnect")
            End If
        End Set
    End Property

    Public Property EstopIdError As String
        Get
            Return _estopIdError
        End Get
        Set(value As String)
            If value <> _estopIdError Then
                _estopIdError = value
                NotifyPropertyChanged("EstopIdError")
            End If
        End Set
    End Property

    Public Property EstopId As String
        Get
            Return _consoleControls.NodeID.ToString
        End Get
        Set(value As String)
            ' Invalid text leaves NodeID unchanged while ValidateNodeID stores the message;
            ' notification is raised either way so the binding re-reads the stored id, e.g. typing
            ' "abc" shows the error and reverts to the previous id.
            If value <> _consoleControls.NodeID.ToString Then
                If ValidateNodeID(value) Then
                    EstopIdError = String.Empty
                    ' Validation has already proved the parse succeeds; Visual Basic passes the
                    ' NodeID property through a temporary and writes the parsed value back after
                    ' the call.
                    Integer.TryParse(value, _consoleControls.NodeID)
                End If
                NotifyPropertyChanged("EstopId")
            End If
        End Set
    End Property

    Public ReadOnly Property ConsoleVersion As ConsoleVersion
        Get
            Return _backingConsole.CurrentConsoleVersion
        End Get
    End Property

    Public ReadOnly Property ConsoleControlsHardwareVersion As String
        Get
            Return _consoleControls.HardwareVersion
        End Get
    End Property

    Public Property Playbacks As ObservableCollection(Of PlaybackControlVM)
        Get
            Return _playbacks
        End Get
        Set(ByVal value As ObservableCollection(Of PlaybackControlVM))
            If value IsNot _playbacks Then
                _playbacks = value
                NotifyPropertyChanged("Playbacks")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing this also changes HtrEnabledVisibility, so both names are announced.
    ''' </summary>
    Public Property HtrEnabled As Boolean
        Get
            Return _playbackManager.ShouldEnforceHTR
        End Get
        Set(ByVal value As Boolean)
            If value <> _playbackManager.ShouldEnforceHTR Then
                _playbackManager.ShouldEnforceHTR = value
                NotifyPropertyChanged("HtrEnabled")
                NotifyPropertyChanged("HtrEnabledVisibility")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Elements bound to this are collapsed while HTR enforcement is off.
    ''' </summary>
    Public ReadOnly Property HtrEnabledVisibility As Visibility
        Get
            If HtrEnabled = False Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Public Property GoOnReleaseEnabled As Boolean
        Get
            Return _playbackManager.ShouldEnforceReleaseToRun
        End Get
        Set(ByVal value As Boolean)
            If value <> _playbackManager.ShouldEnforceReleaseToRun Then
                _playbackManager.ShouldEnforceReleaseToRun = value
                NotifyPropertyChanged("GoOnReleaseEnabled")
            End If
        End Set
    End Property

    Public Property PlaybackConnectionStatuses As String
        Get
            Return _playbackConnectionStatuses
        End Get
        Set(ByVal value As String)
            If (value <> _playbackConnectionStatuses) Then
                _playbackConnectionStatuses = value
                NotifyPropertyChanged("PlaybackConnectionStatuses")
            End If
        End Set
    End Property

#End Region


#Region "===================================== Commands ========================================"

    Public Property ConnectCommand As RelayCommand

    Public Property DisconnectCommand As RelayCommand

    Public Property OpenConsoleSettingsCommand As RelayCommand

    ''' <summary>
    ''' Each command calls the matching public method, so UI and code paths share the same logging
    ''' and console calls.
    ''' </summary>
    Private Sub InitializeCommands()
        Me.ConnectCommand = New RelayCommand(Sub() ConnectConsole())
        Me.DisconnectCommand = New RelayCommand(Sub() DisconnectConsole())

        Me.OpenConsoleSettingsCommand = New RelayCommand(Sub() OpenConsoleSettings())
    End Sub

    ''' <summary>
    ''' ShowDialog blocks until the dialog closes, so the field is cleared only afterwards; the
    ''' dialog receives this view model to bind to.
    ''' </summary>
    Public Sub OpenConsoleSettings()
        If _settingsWindow IsNot Nothing Then
            _settingsWindow.Activate()
            Return
        End If

        _settingsWindow = New ShowstopperConsoleSettingsDialog(Me)
        _settingsWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen
        _settingsWindow.ShowDialog()
        _settingsWindow = Nothing
    End Sub

    ''' <summary>
    ''' True in every state except Connected, including Error and Reconnecting.
    ''' </summary>
    Private Function CanConnectConsole() As Boolean
        Return (_backingConsole.ConsoleConnectionStatus <> ConnectionState.Connected)
    End Function

    Private Function CanDisconnectConsole() As Boolean
        Return (_backingConsole.ConsoleConnectionStatus <> ConnectionState.Disconnected)
    End Function

    Public Sub ConnectConsole()
        ActivityLog.LogInfo(Me, "Connect to console selected.")
        _backingConsole.ConnectConsole()
    End Sub

    Public Sub DisconnectConsole()
        ActivityLog.LogInfo(Me, "Disconnect from console selected.")
        _backingConsole.DisconnectConsole()
    End Sub

#End Region

#Region "===================================== Event Handlers ========================================"

    ''' <summary>
    ''' Only ConnectionStatus and HardwareVersion are forwarded; a controls status change also feeds
    ''' the combined console status.
    ''' </summary>
    Private Sub HandleConsoleControlsChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "ConnectionStatus" Then
            NotifyPropertyChanged("ConsoleControlsConnectionStatusString")
            CalculateConsoleConnectionStatus()
        ElseIf e.PropertyName = "HardwareVersion" Then
            NotifyPropertyChanged("ConsoleControlsHardwareVersion")
        End If
    End Sub

    Private Sub HandlePlaybackCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' A Reset carries no OldItems, so every view model is unhooked and the list emptied; the
        ' status rebuild then yields "No Playbacks Added" and Disconnected.
        If e.Action = Specialized.NotifyCollectionChangedAction.Reset Then
            For Each vm In _playbacks
                RemoveHandler vm.PropertyChanged, AddressOf HandlePlaybackVMPropertyChanged
            Next
            _playbacks.Clear()
            GenerateConnectionStatusList()
            CalculateTotalPlaybackStatus()
            Return
        End If

        ' A Replace supplies both OldItems and NewItems, so removals are processed before
        ' additions.
        If e.OldItems IsNot Nothing Then
            For Each oldItem As Playback In e.OldItems
                HandlePlaybackRemoved(oldItem)
            Next
        End If

        If e.NewItems IsNot Nothing Then
            For Each newItem As Playback In e.NewItems
                HandlePlaybackAdded(newItem)
            Next
        End If
    End Sub

    Private Sub HandlePlaybackAdded(ByVal playback As Playback)
        Dim newPlaybackVM As New PlaybackControlVM(playback, _cueCmds)
        _playbacks.Add(newPlaybackVM)
        AddHandler newPlaybackVM.PropertyChanged, AddressOf HandlePlaybackVMPropertyChanged
        GenerateConnectionStatusList()
        CalculateTotalPlaybackStatus()
    End Sub

    Private Sub HandlePlaybackRemoved(ByVal playback As Playback)
        ' Matches on PlaybackNumber against Playback.Number and removes only the first match; if
        ' none is found the status is still recomputed.
        Dim itemToRemove As PlaybackControlVM = _playbacks.FirstOrDefault(Function(vm) vm.PlaybackNumber = playback.Number)

        If itemToRemove IsNot Nothing Then
            _playbacks.Remove(itemToRemove)
            RemoveHandler itemToRemove.PropertyChanged, AddressOf HandlePlaybackVMPropertyChanged
        End If

        GenerateConnectionStatusList()
        CalculateTotalPlaybackStatus()
    End Sub

    Private Sub HandlePlaybackVMPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Either name triggers the rebuild, since a view model may raise just one of them.
        If e.PropertyName = "ConnectionStatus" Or e.PropertyName = "ConnectionStatusString" Then
            GenerateConnectionStatusList()
            CalculateTotalPlaybackStatus()
        End If
    End Sub

    ''' <summary>
    ''' Re-raises the wrapper property names when the manager changes these settings itself, so
    ''' bound controls update without going through the setters here.
    ''' </summary>
    Private Sub HandlePlaybackManagerPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "ShouldEnforceHTR" Then
            NotifyPropertyChanged("HtrEnabled")
            NotifyPropertyChanged("HtrEnabledVisibility")
        ElseIf e.PropertyName = "ShouldEnforceReleaseToRun" Then
            NotifyPropertyChanged("GoOnReleaseEnabled")
        End If
    End Sub

#End Region

#Region "===================================== Private Methods ========================================"

    ''' <summary>
    ''' Groups identical status strings in first-seen order; e.g. statuses Connected, Error,
    ''' Connected give "2 Playbacks Connected, 1 Playbacks Error". An empty list yields a fixed
    ''' message instead of an empty string.
    ''' </summary>
    Private Sub GenerateConnectionStatusList()
        Dim statusString As List(Of String) = (From vm As PlaybackControlVM In _playbacks Select vm.ConnectionStatusString).ToList()

        If statusString.Count = 0 Then
            PlaybackConnectionStatuses = "No Playbacks Added"
            Return
        End If

        Dim groups = statusString.GroupBy(Function(status) status)
        Dim groupStrings = groups.Select(Function(statusGroup) $"{statusGroup.Count()} Playbacks {statusGroup.Key}").ToList()
        Dim groupList = String.Join(", ", groupStrings)
        PlaybackConnectionStatuses = groupList

    End Sub

    ''' <summary>
    ''' Checks run in order and the first match wins: all Connected, any Connecting, all
    ''' Disconnected, all Reconnecting, any Error, any Connected (partial). E.g. Connected plus
    ''' Error gives Error, Connected plus Disconnected gives PartiallyConnected, and a mix of
    ''' Disconnected and Reconnecting matches nothing and keeps the Disconnected default. No
    ''' playbacks also gives Disconnected.
    ''' </summary>
    Private Sub CalculateTotalPlaybackStatus()
        Dim connectionStatus As ConnectionState = ConnectionState.Disconnected

        Dim connStatusList = (From vm As PlaybackControlVM In _playbacks Select vmStatus = vm.ConnectionStatus).ToList()

        If connStatusList.Count = 0 Then
            PlaybacksConnectionStatus = ConnectionState.Disconnected
            Return
        End If

        If connStatusList.All(Function(status) status = ConnectionState.Connected) Then
            connectionStatus = ConnectionState.Connected
        ElseIf connStatusList.Any(Function(status) status = ConnectionState.Connecting) Then
            connectionStatus = ConnectionState.Connecting
        ElseIf connStatusList.All(Function(status) status = ConnectionState.Disconnected) Then
            connectionStatus = ConnectionState.Disconnected
        ElseIf connStatusList.All(Function(status) status = ConnectionState.Reconnecting) Then
            connectionStatus = ConnectionState.Reconnecting
        ElseIf connStatusList.Any(Function(status) status = ConnectionState.Error) Then
            connectionStatus = ConnectionState.Error
        ElseIf connStatusList.Any(Function(status) status = ConnectionState.Connected) Then
            connectionStatus = ConnectionState.PartiallyConnected
        End If

        PlaybacksConnectionStatus = connectionStatus
    End Sub

    ''' <summary>
    ''' Combines the controls state with the playback total; e.g. controls Connected with playbacks
    ''' Disconnected falls through every branch to PartiallyConnected, while either side Connecting
    ''' wins over Error on the other. The result is stored as its string form.
    ''' </summary>
    Private Sub CalculateConsoleConnectionStatus()
        Dim coreConnectionStatus As ConnectionState
        Dim playbackConnectionStatus As ConnectionState = PlaybacksConnectionStatus
        Dim connectionStatus As ConnectionState = ConnectionState.Disconnected

        'order of precedence: 1. Connected 2. Connecting 3. Disconnected 4. Partially Connected    
        coreConnectionStatus = _consoleControls.ConnectionStatus

        If coreConnectionStatus = ConnectionState.Connected AndAlso playbackConnectionStatus = ConnectionState.Connected Then
            connectionStatus = ConnectionState.Connected
        ElseIf coreConnectionStatus = ConnectionState.Connecting OrElse playbackConnectionStatus = ConnectionState.Connecting Then
            connectionStatus = ConnectionState.Connecting
        ElseIf coreConnectionStatus = ConnectionState.Disconnected AndAlso playbackConnectionStatus = ConnectionState.Disconnected Then
            connectionStatus = ConnectionState.Disconnected
        ElseIf coreConnectionStatus = ConnectionState.Reconnecting OrElse playbackConnectionStatus = ConnectionState.Reconnecting Then
            connectionStatus = ConnectionState.Reconnecting
        ElseIf coreConnectionStatus = ConnectionState.Error OrElse playbackConnectionStatus = ConnectionState.Error Then
            connectionStatus = ConnectionState.Error
        Else
            connectionStatus = ConnectionState.PartiallyConnected
        End If

        ConsoleConnectionStatus = connectionStatus.ToString()
    End Sub

#End Region

#Region "===================================== Methods ========================================"

    ''' <summary>
    ''' Both bounds are inclusive, so 0 and MAX_NODES are accepted; as a side effect the method sets
    ''' or clears EstopIdError, so callers can rely on the message matching the last check.
    ''' </summary>
    Public Function ValidateNodeID(ByVal value As String) As Boolean
        Dim intValue As Integer

        If Integer.TryParse(value, intValue) = False Then
            EstopIdError = "E-Stop ID must be a number."
            Return False
        End If

        If intValue < 0 Or intValue > SpikemarkCore.Showstopper.MAX_NODES Then
            EstopIdError = $"E-Stop ID must be between 0 and {SpikemarkCore.Showstopper.MAX_NODES}."
            Return False
        End If

        EstopIdError = String.Empty
        Return True
    End Function

#End Region

End Class
End Namespace
