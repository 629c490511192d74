Imports System.Collections.Specialized
Imports Zenletix.SpikemarkCore.Persistence
Imports ZENLETIX.Logging

Public Structure ConsoleSetupData
    Public version As ConsoleVersion
    Public ConsoleDisplayName As String
    Public PlaybackPorts As Dictionary(Of Integer, String)
    Public ConsoleControlsPort As String
    Public GlobalHTRPref As Boolean
    Public PlaybackHTRPref As Boolean
    ''' <summary>
    ''' PlaybackPorts is compared by reference, so two settings holding equal but separate port
    ''' dictionaries count as unequal. The other fields are compared by value, and "And"
    ''' evaluates every comparison.
    ''' </summary>
    Public Shared Operator =(left As ConsoleSetupData, right As ConsoleSetupData) As Boolean
        Return _
            left.version = right.version _
                And left.ConsoleDisplayName = right.ConsoleDisplayName _
                And left.PlaybackPorts Is right.PlaybackPorts _
                And left.ConsoleControlsPort = right.ConsoleControlsPort _
                And left.GlobalHTRPref = right.GlobalHTRPref _
                And left.PlaybackHTRPref = right.PlaybackHTRPref
    End Operator

    Public Shared Operator <>(left As ConsoleSetupData, right As ConsoleSetupData) As Boolean
        Return Not left = right
    End Operator
End Structure


''' <summary>
''' Manages the playback and console controls.  Provides a gateway to all instances of both.
''' </summary>
''' <remarks></remarks>
Public Class ConsoleManager
    Inherits PersistableComponent

#Region "Private Variables/Dependencies"

    Private _playbackManager As IPlaybackManager
    Private _consoleControlsManager As IConsoleControlsManager
    Private _jogControlsManager As Jogging.IJogModule.IJogHandler
    Private _registryPersister As IRegistryPersister

    Protected _currentConnectionProvider As ConnectionProviderBase

    ''' <summary>
    ''' Marked obsolete. The version now comes from _currentConsoleSettings.version, as
    ''' CurrentConsoleVersion shows.
    ''' </summary>
    <Obsolete()>
    Private _currentConsoleVersion As ConsoleVersion = ConsoleVersion.CDSConsole

#End Region

#Region "Public constances"
    Public Const REGISTRY_TAG As String = "Console"
#End Region

#Region "Private Constances"
    ''' <summary>
    ''' Shared by every ConsoleManager. Callers copy PlaybackPorts before adding to it, so these
    ''' defaults stay at four playback ports.
    ''' </summary>
    Private Shared _DefaultCDSConsoleSettings As New ConsoleSetupData With {
        .version = ConsoleVersion.CDSConsole,
        .ConsoleDisplayName = "CDS Console",
        .PlaybackPorts = New Dictionary(Of Integer, String) From {
            {1, "COM100"},
            {2, "COM101"},
            {3, "COM102"},
            {4, "COM103"}
    }, .ConsoleControlsPort = "COM104",
        .GlobalHTRPref = False,
        .PlaybackHTRPref = False
    }

    ''' <summary>
    ''' Shared field initializers run in textual order. _DefaultCDSConsoleSettings must stay
    ''' above this line, or this entry would read an uninitialized structure.
    ''' </summary>
    Private Shared _DefaultSettings As New Dictionary(Of ConsoleVersion, ConsoleSetupData) From {
        {ConsoleVersion.CDSConsole, DefaultCDSConsoleSettings}
    }
#End Region

#Region "Private Variables/Dependencies"
    ''' <summary>
    ''' Kept boxed and read through CBool. It is the fallback when the registry holds no
    ''' AutoConnect value, and it also sets the provider's starting auto-connect flag.
    ''' </summary>
    Private _defaultAutoConnect As Object = False ' dummy object to pass as default values
    ''' <summary>
    ''' Copies the structure, but PlaybackPorts still refers to the same shared dictionary as
    ''' the defaults.
    ''' </summary>
    Private _currentConsoleSettings As ConsoleSetupData = DefaultCDSConsoleSettings
    Private _autoConnect As Boolean

#End Region

#Region "Constructors/Destructors"
    ''' <summary>
    ''' Creates a console manager using the specified playback manager and imports the autoconnect setting
    ''' </summary>
    ''' <param name="playbackManager">A playback manager that can be used to manage the Playbacks associated with this console</param>
    ''' <param name="consoleControlsManager">A console controls manager that can be used to control the connection to the console hardware controls</param>
    ''' <param name="registryPersister">An optional setting for internal testing that determines where to read and write settings.</param>
    ''' <remarks>Changes to attributes of the playback or jog manager WILL change the state of this object.
    ''' </remarks>
    Sub New(playbackManager As IPlaybackManager,
            consoleControlsManager As IConsoleControlsManager,
            Optional registryPersister As IRegistryPersister = Nothing)
        _consoleControlsManager = consoleControlsManager
        _playbackManager = playbackManager

        'initialize notifications objects, if provided for testing
        If registryPersister Is Nothing Then
            _registryPersister = New RegistryPersister(REGISTRY_TAG)
        Else
            _registryPersister = registryPersister
        End If

        'HACK 8/18/2016 - force the console version to run with defaults.  THis will probabaly need to be removed
        'before being used elsewhere
        _currentConsoleSettings = DefaultCDSConsoleSettings

        'initialize connection provider
        Dim addressMapping As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)(_currentConsoleSettings.PlaybackPorts)
        ' The copy above keeps this key out of the shared default dictionary. Dictionary.Add
        ' throws if ComponentId matches a playback key, 1 to 4 in the defaults.
        addressMapping.Add(_consoleControlsManager.ComponentId, _currentConsoleSettings.ConsoleControlsPort)
        _currentConnectionProvider = New SerialConnectionProvider(addressMapping, CBool(_defaultAutoConnect))

        'initialize connections
        _consoleControlsManager.ConnectionProvider = _currentConnectionProvider
        ' Both managers must hold the provider before the AutoConnect reload below. A stored
        ' "True" calls ConnectConsole, which writes to this provider's mapping.
        _playbackManager.ConnectionProvider = _currentConnectionProvider
        SubscribePlaybackManagerToConsole()
        'subscribe to the playbacks qcollection so we can dynamically create
        'components and connection providers when ports are allocated
        If _playbackManager.Playbacks IsNot Nothing Then _
            AddHandler _playbackManager.Playbacks.CollectionChanged, AddressOf HandlePlaybackCollectionChange

        'discover the last autoconnect setting (if any). This will update the Autoconnect setting for the playbacks
        'and the consoles
        ReloadAutoConnectSettingFromRegistry()
    End Sub
#End Region

#Region "Public Properites"
    ''' <summary>
    ''' Gets the current default settings for the individual console
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property DefaultCDSConsoleSettings As ConsoleSetupData
        Get
            Return _DefaultCDSConsoleSettings
        End Get
    End Property

    ''' <summary>
    ''' Maps of aviilable defaults.  This is useful when connecting a console from a running instance. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property DefaultSettings As Dictionary(Of ConsoleVersion, ConsoleSetupData)
        Get
            Return _DefaultSettings
        End Get
    End Property

    ''' <summary>
    ''' Gets the most trash version of the connection state of all the playbacks associated with this console.  If any playback is connected, the connection state is returned as connected.  
    ''' If only some are connected, partially connected is returned.  
    ''' If all playbacks are disconnected, disconnected is returned.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Return valuses should be Connected, PartialConnected, Disconnected</remarks>
    Public ReadOnly Property PlaybackConnectionStatus As ConnectionState
        Get
            Return _playbackManager.ConnnectionStatus
        End Get
    End Property

    ''' <summary>
    ''' Gets the connection state of the jog controls accessory.  Return states: Connected, Connecting, Disconnecting, Disconnected
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ConsoleControlsConnectionStatus As ConnectionState
        Get
            Return _consoleControlsManager.ConnectionStatus
        End Get
    End Property

    ''' <summary>
    ''' Gets the most trash version of the connection state of the console.  If all components are connected, the state is connected.  
    ''' If only some are connected, partially connected is returned.  
    ''' If all components are disconnected, disconnected is returned.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Return valuses should be Connected, PartialConnected, Disconnected</remarks>
    Public ReadOnly Property ConsoleConnectionStatus As ConnectionState
        Get
            Dim result As ConnectionState
            ' Precedence: Connected only when both are connected. Any Connected or
            ' PartialConnected gives PartialConnected, then Connecting, then Disconnecting.
            ' Example: playbacks Connecting and controls Connected gives PartialConnected.
            If PlaybackConnectionStatus = ConnectionState.Connected And
                ConsoleControlsConnectionStatus = ConnectionState.Connected Then
                result = ConnectionState.Connected
            ElseIf PlaybackConnectionStatus = ConnectionState.PartialConnected _
                Or PlaybackConnectionStatus = ConnectionState.Connected _
                Or ConsoleControlsConnectionStatus = ConnectionState.PartialConnected _
                Or ConsoleControlsConnectionStatus = ConnectionState.Connected Then
                result = ConnectionState.PartialConnected
            ElseIf PlaybackConnectionStatus = ConnectionState.Connecting _
                Or ConsoleControlsConnectionStatus = ConnectionState.Connecting Then
                result = ConnectionState.Connecting
            ElseIf PlaybackConnectionStatus = ConnectionState.Disconnecting _
                Or ConsoleControlsConnectionStatus = ConnectionState.Disconnecting Then
                result = ConnectionState.Disconnecting
            Else
                result = ConnectionState.Disconnected
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Gets the connection providers associated with the current version of the console
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ConnectionProvider As ConnectionProviderBase
        Get
            Return _currentConnectionProvider
        End Get
    End Property

    Public ReadOnly Property CurrentConsoleVersion As ConsoleVersion
        Get
            Return _currentConsoleSettings.version
        End Get
    End Property

    Public Property CurrentConsoleSettings As ConsoleSetupData
        Get
            Return _currentConsoleSettings
        End Get
        Set(value As ConsoleSetupData)
            _currentConsoleSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates if we will automatically connect when the console manager is initiated.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>When set, the playback and console controls autconnect settings are updated.
    ''' If a transition was made from false to true, the console is conected.
    ''' </remarks>
    Public Property AutoConnect As Boolean
        Get
            Return _autoConnect
        End Get
        Set(value As Boolean)
            ' _autoConnect starts False, so assigning False at load does nothing. The
            ' components keep whatever AutoConnect they already had until the value actually
            ' changes.
            If value <> _autoConnect Then
                _autoConnect = value
                ' Components are updated, and possibly connected, before listeners hear about
                ' the change.
                UpdateAutoConnect()
                NotifyPropertyChanged("AutoConnect")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets a persister which can be used to save and load settings.  This object shoul 
    ''' not ever be overwritten.  Therefore, it's properties may be set, but they object 
    ''' itself may never be set.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Registry As IRegistryPersister
        Get
            Return Me._registryPersister
        End Get
    End Property

    ''' <summary>
    ''' Gets the playback manager associated with this console
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PlaybackManager As IPlaybackManager
        Get
            Return _playbackManager
        End Get
    End Property

    ''' <summary>
    ''' Gets the console controls manager
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ConsoleControlsManager As IConsoleControlsManager
        Get
            Return _consoleControlsManager
        End Get
    End Property

#End Region

#Region "Inter-Module Behaviors"

#Region "Playback Manager to console Functions"
    ''' <summary>
    ''' Enables the playbacks to be directly connected to the console components
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SubscribePlaybackManagerToConsole()

        ' If either manager is missing, none of the four routes below is wired. "Or" evaluates
        ' both checks.
        If (_consoleControlsManager Is Nothing Or _playbackManager Is Nothing) Then
            Return
        End If

        ' Hold-to-run state from the deadman control goes straight to the playback manager.
        ' These lambdas are not kept, so the handlers stay attached for the life of both
        ' objects.
        AddHandler _consoleControlsManager.DeadmanChange, Sub(isHTR As Boolean)
                                                              _playbackManager.IsHTR = isHTR
                                                          End Sub

        AddHandler _consoleControlsManager.OnNextCueDown, Sub()
                                                              _playbackManager.LoadNextCue()
                                                          End Sub

        AddHandler _consoleControlsManager.OnPrevCueDown, Sub()
                                                              _playbackManager.LoadPreviousCue()
                                                          End Sub

        ' Losing the hardware controls link soft-stops the playbacks.
        AddHandler _consoleControlsManager.HardwareConnectionLost, Sub()
                                                                       _playbackManager.SoftStop()
                                                                   End Sub

    End Sub
#End Region

#Region "Playback Collection MAnagement"
    ''' <summary>
    ''' For when new playbacks are added and removed to the collection dynamically.  
    ''' Each handler will subscribe all playbacks in the collection to the console 
    ''' when the collection changes.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub HandlePlaybackCollectionChange(sender As Object, e As NotifyCollectionChangedEventArgs)

        ' Only Add and Remove are handled. Playbacks arriving by Replace or Reset get no
        ' provider or AutoConnect value here.
        Select Case e.Action
            'Account for newly added playbacks
            Case NotifyCollectionChangedAction.Add
                ' The typed loop variable casts each item. An item that is not a Playback
                ' throws InvalidCastException.
                For Each playbackObj As Playback In e.NewItems
                    'attach autoconnect settings.  NOTE: more should 
                    'probabaly be attached here eventually
                    playbackObj.ConnectionProvider = Me.ConnectionProvider
                    playbackObj.AutoConnect = Me.AutoConnect
                Next
                'Account for removing playbacks that are no longer needed
            Case NotifyCollectionChangedAction.Remove
                For Each playbackObj As Playback In e.OldItems
                    'handle proper connection states 
                    playbackObj.AutoConnect = False
                    playbackObj.DisconnectFromHardware()
                Next

        End Select

    End Sub
#End Region


#Region "AutoConnect Settings Management"
    ''' <summary>
    ''' Updates the autoconnect settings of the playbacks, console controls, and connection provider.
    ''' Sets the connection providers autoreconnect toggle, to the new setting.
    ''' </summary>
    ''' <remarks>NOTE: This will not disconnect a connected playback even if 
    ''' autoconnect is being turned off.  Use a softstop event to manually disconnect 
    ''' playbacks according to our new policy for disconnection.</remarks>
    Private Sub UpdateAutoConnect()

        'update the console manager
        _consoleControlsManager.AutoConnect = AutoConnect

        'Update the autoconnect attributes of all playbacks
        System.Linq.Enumerable.ToList(_playbackManager.Playbacks).ForEach(
                Sub(playback As Playback)
                    ' Playbacks is copied to a list first, then every playback gets the new
                    ' value.
                    playback.AutoConnect = AutoConnect
                End Sub)

        'Update the autoconnect attribute of the connection provider
        If _currentConnectionProvider IsNot Nothing Then
            _currentConnectionProvider.AutoReconnectToggle = AutoConnect
        End If

        ' Connecting happens only when the value turns on, after the provider's reconnect
        ' toggle is already set. Turning it off leaves existing connections up.
        If AutoConnect Then ConnectConsole()
    End Sub

    ''' <summary>
    ''' Saves autoconnect setting to the accessible registry
    ''' </summary>
    ''' <remarks></remarks>
    Sub SaveAutoConnectSettingToRegistry()
        ' CStr gives "True" or "False", which Boolean.Parse reads back on reload.
        _registryPersister.SaveValue("AutoConnect", CStr(AutoConnect))
    End Sub

    ''' <summary>
    ''' Loads autoconnect setting from the registry and updates the internal settings instruments
    ''' </summary>
    ''' <remarks></remarks>
    Sub ReloadAutoConnectSettingFromRegistry()

        'check the registry
        Dim regValu As String = _registryPersister.LoadValue("AutoConnect")

        ' A stored value other than "True" or "False" (case-insensitive, surrounding spaces
        ' allowed) makes Boolean.Parse throw FormatException.
        If regValu IsNot Nothing Then
            'if a value was found, load it 
            'this will trigger autoconnect if true
            AutoConnect = Boolean.Parse(regValu)
        Else
            'no valued existed in registry, use defaults
            AutoConnect = CBool(_defaultAutoConnect)
        End If

    End Sub

#End Region

#Region "Connect Console Methods"
    ''' <summary>
    ''' Consoles the console from a specific devbice and port.
    ''' </summary>
    ''' <param name="consoleSettings">The console settings to use to connect to the actual device.  This is more usefull when connecting from Default setings or from the factory</param>
    Public Sub ConnectConsole(consoleSettings As ConsoleSetupData)
        ' Settings are stored before any connection attempt. They stay the current settings
        ' even if the connect calls below fail.
        _currentConsoleSettings = consoleSettings
        ActivityLog.LogDebug(Me, "Continuing with console connection.")
        'update connection provider mappings
        Dim addressMapping As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)(_currentConsoleSettings.PlaybackPorts)
        addressMapping.Add(_consoleControlsManager.ComponentId, _currentConsoleSettings.ConsoleControlsPort)
        ' The provider gets a fresh copy each call, so the caller's PlaybackPorts dictionary
        ' is never changed. Add throws on a key clash, as in the constructor.
        _currentConnectionProvider.IdToAddressMapping = addressMapping

        'actualy attempt connection - this should actually happen through the connection providers
        'in the future
        _consoleControlsManager.ConnectToHardware()
        ' The hardware controls are asked to connect before the playbacks.
        _playbackManager.ConnectPlaybacks()
    End Sub

    Public Sub ConnectConsole(consoleVersion As ConsoleVersion)
        ' An unknown version is ignored silently. Only CDSConsole has defaults.
        If Not DefaultSettings.ContainsKey(consoleVersion) Then Return
        ConnectConsole(DefaultSettings(consoleVersion))
    End Sub

    Public Sub ConnectConsole()
        ' Nothing here is the default structure, compared through the custom operator. It
        ' returns only when every field is default, including a null PlaybackPorts.
        If CurrentConsoleSettings = Nothing Then Return
        ConnectConsole(CurrentConsoleSettings)
    End Sub
#End Region

#Region "Disconnect Console Methods"
    ''' <summary>
    ''' Disconnects the console
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisconnectConsole()
        ActivityLog.LogDebug(Me, "Disconnecting console")
        'disconnect console compinants.  THis should be composed by the connection providers
        _playbackManager.DisconnectPlaybacks()
        ' Shutdown runs in reverse order of connection: playbacks first, then hardware
        ' controls.
        _consoleControlsManager.DisconnectFromHardware()
    End Sub
#End Region
#End Region


End Class
