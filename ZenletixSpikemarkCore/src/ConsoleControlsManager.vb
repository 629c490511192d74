' Connects the application to a console control device: it opens a connection through a connection
' provider, polls it with heartbeat requests, guards it with a watchdog, and turns incoming text
' messages into events and state changes. Incoming messages are converted to ConsoleEvent objects
' and checked against an opcode argument table. They are then dispatched to deadman, cue, jog,
' heartbeat, info and e-stop handlers. The class also registers itself with the jog module as a
' jog handler, so button and paddle input flows through the same handlers. ComponentId and
' ConnectionProvider must be set before ConnectToHardware, because the device address is looked up
' from them.
Imports System.ComponentModel

Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Jogging
Imports Zenletix.SpikemarkCore.Persistence

Imports ZENLETIX.Logging

Public Class ConsoleControlsManager
    Inherits BaseComponent
    Implements IConsoleControlsManager, IJogModule.IJogHandler

#Region "Data members"

    ''' <summary>
    ''' The current connection; HandleMessage drops responses whose sender is not this instance, so
    ''' replacing it stops processing of anything the previous connection still delivers.
    ''' </summary>
    Private _connection As IConnection
    Private _jogModule As IJogModule
    Private _autoConnect As Boolean
    Private _componentId As Integer = 0
    Private _connectionProvider As ConnectionProviderBase
    ''' <summary>
    ''' Holds a Boolean once a heartbeat reply or a disconnect has set it, and Nothing before that.
    ''' </summary>
    Private _IsHardwareConnected As Object
    ''' <summary>
    ''' Gates paddle speed changes: HandleJogSpeedChangeRequest ignores new speeds while this is
    ''' False.
    ''' </summary>
    Private _IsJogBtnDown As Boolean
    Private _poller As ConnectionPoller
    ''' <summary>
    ''' Passed as both timing arguments of the ConnectionWatchdog constructor when the first
    ''' watchdog is created.
    ''' </summary>
    Private _watchdogTimeout As Integer = 3000
    Private _connectionWatchdog As ConnectionWatchdog

    ''' <summary>
    ''' Node id used when the persister has no stored value.
    ''' </summary>
    Private Const DEFAULT_ESTOP_ID As Integer = 0
    Private Const REGISTRY_ESTOP_ID_KEY As String = "NodeId"
    Private _nodeId As Integer
    Private _estopStatus As ShowstopperNode.ShowstopperNodeStatus =
            ShowstopperNode.ShowstopperNodeStatus.Unknown

    ''' <summary>
    ''' Created in the constructor before NodeId is first assigned; the NodeId setter skips saving
    ''' while this is Nothing.
    ''' </summary>
    Private _registryPersister As IRegistryPersister = Nothing

    ''' <summary>
    ''' HandleMessage drops any opcode missing from this table and any event whose argument count
    ''' differs; for example SET_JOG_SPEED with two arguments is logged and ignored. HANDSHAKE,
    ''' JOG_CALIBRATION and DISCONNECT are only sent, so if received they are reported as unknown
    ''' opcodes.
    ''' </summary>
    Private ReadOnly OpcodeExpectedArgCount As New Dictionary(Of ConsoleOpcodes, Integer) From {
        {ConsoleOpcodes.DEADMAN_DOWN, 0},
        {ConsoleOpcodes.DEADMAN_UP, 0},
        {ConsoleOpcodes.LOAD_NEXT_CUE, 0},
        {ConsoleOpcodes.LOAD_PREV_CUE, 0},
        {ConsoleOpcodes.JOG_DOWN, 0},
        {ConsoleOpcodes.JOG_UP, 0},
        {ConsoleOpcodes.SET_JOG_SPEED, 1},
        {ConsoleOpcodes.HEARTBEAT, 1},
        {ConsoleOpcodes.ESTOP_DOWN, 0},
        {ConsoleOpcodes.ESTOP_UP, 0},
        {ConsoleOpcodes.INFO, 1}
    }

    ''' <summary>
    ''' Applied as the poller's PollingInterval only when the poller is first created in
    ''' ConnectToHardware.
    ''' </summary>
    Private _heartbeatInterval As Integer = 300
    Private _hardwareVersion As String

    ''' <summary>
    ''' HandleMessage has already checked that exactly one argument is present; "42" is forwarded as
    ''' speed 42, while "abc" is logged and dropped.
    ''' </summary>
    Protected Sub TryJogSpeedChange(args As List(Of String))
        Dim newSpeed As Integer
        If Not Integer.TryParse(args.Item(0), newSpeed) Then
            ActivityLog.LogWarn(Me, "Invalid jog speed received from console: " & args.Item(0))
            Return
        End If
        HandleJogSpeedChangeRequest(newSpeed)
    End Sub

    ''' <summary>
    ''' The flag is set before the jog module is told, so paddle speed changes arriving afterwards
    ''' are forwarded instead of ignored.
    ''' </summary>
    Public Sub HandleStartJoggingRequest() Implements IJogModule.IJogHandler.HandleStartJoggingRequest
        Me.IsJogBtnDown = True
        Me.JogModule.JogButtonDown()
        RaiseEvent OnJogStatusChange(True)
    End Sub

    ''' <summary>
    ''' Also reached from HandleConnectionTimeout, which ends jogging when the watchdog fires.
    ''' </summary>
    Public Sub HandleEndJoggingRequest() Implements IJogModule.IJogHandler.HandleEndJoggingRequest
        Me.IsJogBtnDown = False
        Me.JogModule.JogButtonUp()
        RaiseEvent OnJogStatusChange(False)
    End Sub

    Public Sub HandleJogSpeedChangeRequest(newSpeed As Integer) Implements IJogModule.IJogHandler.HandleJogSpeedChangeRequest
        If Me.IsJogBtnDown Then
            ' A result of Integer.MinValue from JogPaddleChange is treated as nothing to report,
            ' so no OnJogSpeedChange is raised for it.
            Dim speed As Integer = Me.JogModule.JogPaddleChange(newSpeed)
            If speed <> Integer.MinValue Then _
                RaiseEvent OnJogSpeedChange(speed)
        End If
    End Sub

    Public Sub HandleJogPositionChangeRequest(courseIncrement As String, fineIncrement As String) Implements IJogModule.IJogHandler.HandleJogPositionChangeRequest
        ActivityLog.LogWarn(Me, "Jog Position Change not supported on CDS Console.")
    End Sub

    Public Sub HandleJogManagerChange() Implements IJogModule.IJogHandler.HandleJogManagerChange
        'Do Nothing
    End Sub

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Registers this instance with the jog module and restores the node id from the persister;
    ''' Integer.Parse throws if the stored text is not a whole number.
    ''' </summary>
    Public Sub New(jogModule As IJogModule, Optional connectionProvider As ConnectionProviderBase = Nothing)
        MyBase.New()

        ' Must be created before NodeId is assigned below, or the setter would not save the value.
        _registryPersister = New RegistryPersister("Console")
        Me._connection = Nothing
        Me._connectionProvider = connectionProvider
        Me._jogModule = jogModule

        If Not Me._jogModule Is Nothing Then _
            Me._jogModule.AddJogHandler(Me)

        ' Load the Showstopper node Id from persistent storage
        Dim storedNodeId As String = Me._registryPersister.LoadValue(REGISTRY_ESTOP_ID_KEY)
        ' _nodeId starts at 0, so a stored "5" passes the setter's change check and is saved and
        ' notified again; a missing value gives 0, which equals the current value and triggers
        ' nothing.
        If Not String.IsNullOrEmpty(storedNodeId) Then
            Me.NodeId = Integer.Parse(storedNodeId)
        Else
            Me.NodeId = DEFAULT_ESTOP_ID
        End If

    End Sub

#End Region

#Region "Events"
    Public Event DeadmanChange As IConsoleControlsManager.DeadmanChangeEventHandler Implements IConsoleControlsManager.DeadmanChange
    Public Event OnNextCueDown As IConsoleControlsManager.OnNextCueDownEventHandler Implements IConsoleControlsManager.OnNextCueDown
    Public Event OnPrevCueDown As IConsoleControlsManager.OnPrevCueDownEventHandler Implements IConsoleControlsManager.OnPrevCueDown
    Public Event OnJogSpeedChange As IConsoleControlsManager.OnJogSpeedChangeEventHandler Implements IConsoleControlsManager.OnJogSpeedChange
    Public Event OnJogStatusChange As IConsoleControlsManager.OnJogStatusChangeEventHandler Implements IConsoleControlsManager.OnJogStatusChange
    Public Event HardwareConnectionLost As IConsoleControlsManager.HardwareConnectionLostEventHandler Implements IConsoleControlsManager.HardwareConnectionLost

#End Region

#Region "Properties"
    ''' <summary>
    ''' The constructor writes _jogModule directly; this setter is for later swaps.
    ''' </summary>
    Public Property JogModule As IJogModule Implements IJogModule.IJogHandler.JogModule
        Get
            Return Me._jogModule
        End Get
        Set(value As IJogModule)
            ' Returning on the same instance avoids a second AddJogHandler for this handler.
            If value Is Me._jogModule Then Return

            Dim oldModule As IJogModule = Me._jogModule
            Me._jogModule = value
            If Not oldModule Is Nothing Then _
                oldModule.RemoveJogHandler(Me)
            If Not Me._jogModule Is Nothing Then _
                Me._jogModule.AddJogHandler(Me)
        End Set
    End Property

    Public Property ConsoleConnection() As IConnection
        Get
            Return Me._connection
        End Get
        Protected Set(value As IConnection)
            Me._connection = value
        End Set
    End Property

    ''' <summary>
    ''' Reports Disconnected when no connection exists yet; change notifications for this property
    ''' come from HandleConnectionChange.
    ''' </summary>
    Public Property ConnectionStatus As ConnectionState Implements IConsoleControlsManager.ConnectionStatus
        Get
            If Me._connection Is Nothing Then Return ConnectionState.Disconnected
            Return Me._connection.Status
        End Get
        Set(value As ConnectionState)
            ' The status is read-only in practice; assigning it always throws.
            Throw New NotSupportedException()
        End Set
    End Property

  ''' <summary>
  ''' Turning this on attempts a connection, while turning it off only clears auto-reconnect on the
  ''' existing connection and does not disconnect.
  ''' </summary>
  Public Property AutoConnect As Boolean Implements IConsoleControlsManager.AutoConnect
    Get
      Return _autoConnect
    End Get
    Set(ByVal value As Boolean)
      If value = _autoConnect Then Return
      _autoConnect = value
      If _connection IsNot Nothing Then
        _connection.IsAutoReconnect = value
      End If
      If _autoConnect Then
        ' ConnectToHardware returns early unless the status is Disconnected, so enabling this
        ' while connected changes nothing else.
        ConnectToHardware()
      End If
    End Set
  End Property

    Public Property ComponentId As Integer Implements IConsoleControlsManager.ComponentId
        Get
            Return Me._componentId
        End Get
        Set(value As Integer)
            Me._componentId = value
        End Set
    End Property

    Public Property ConnectionProvider As ConnectionProviderBase Implements IConsoleControlsManager.ConnectionProvider
        Get
            Return Me._connectionProvider
        End Get
        Set(value As ConnectionProviderBase)
            Me._connectionProvider = value
        End Set
    End Property

    Public Property IsHardwareConnected As Object
        Get
            Return Me._IsHardwareConnected
        End Get
        Set(value As Object)
            Me._IsHardwareConnected = value
        End Set
    End Property

    Public Property IsJogBtnDown As Boolean
        Get
            Return _IsJogBtnDown
        End Get
        Set(ByVal value As Boolean)
            _IsJogBtnDown = value
        End Set
    End Property

    Protected Property Poller As ConnectionPoller
        Get
            Return _poller
        End Get
        Set(ByVal value As ConnectionPoller)
            If value Is _poller Then Return
            _poller = value
            NotifyPropertyChanged("Poller")
        End Set
    End Property

    ''' <summary>
    ''' Moves the WatchdogTimeout subscription from the old watchdog to the new one, so only the
    ''' current watchdog can call HandleConnectionTimeout.
    ''' </summary>
    Public Property ConnectionWatchdog As ConnectionWatchdog
        Get
            Return _connectionWatchdog
        End Get
        Set(ByVal value As ConnectionWatchdog)
            If value Is _connectionWatchdog Then Return

            If _connectionWatchdog IsNot Nothing Then
                RemoveHandler _connectionWatchdog.WatchdogTimeout, AddressOf HandleConnectionTimeout
            End If

            _connectionWatchdog = value

            If _connectionWatchdog IsNot Nothing Then
                AddHandler _connectionWatchdog.WatchdogTimeout, AddressOf HandleConnectionTimeout
            End If
        End Set
    End Property

    ''' <summary>
    ''' The change notification uses the REGISTRY_ESTOP_ID_KEY constant, whose text is also
    ''' "NodeId".
    ''' </summary>
    Public Property NodeId() As Integer Implements IShowstopperNodeStatusProvider.NodeId
        Get
            Return _nodeId
        End Get
        Set(ByVal value As Integer)
            If value = _nodeId Then Return
            _nodeId = value
            If (Not _registryPersister Is Nothing) Then
                _registryPersister.SaveValue(REGISTRY_ESTOP_ID_KEY, value.ToString())
            End If
            NotifyPropertyChanged(REGISTRY_ESTOP_ID_KEY)
        End Set
    End Property

    ''' <summary>
    ''' Always reports False; assigned values are discarded.
    ''' </summary>
    Public Property RequiresFreshness As Boolean Implements IShowstopperNodeStatusProvider.RequiresFreshness
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            'Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Logs and notifies only on a real change, so three ESTOP_DOWN messages in a row produce one
    ''' log entry and one notification.
    ''' </summary>
    Public Property EStopStatus As ShowstopperNode.ShowstopperNodeStatus Implements IShowstopperNodeStatusProvider.EStopStatus
          Get
            Return _estopStatus
        End Get
        Set(ByVal value As ShowstopperNode.ShowstopperNodeStatus)
        If value = _estopStatus Then Return
        _estopStatus = value
        ActivityLog.LogInfo(Me, ("Console E-STOP status changed to: " & value.ToString()))
        NotifyPropertyChanged("EStopStatus")
      End Set
    End Property

    Public Property HardwareVersion As String Implements IConsoleControlsManager.HardwareVersion
        Get
            Return _hardwareVersion
        End Get
        Set(value As String)
            If value = _hardwareVersion Then Return
            _hardwareVersion = value
            NotifyPropertyChanged("HardwareVersion")
        End Set
    End Property

#End Region

#Region "Connections"

    ''' <summary>
    ''' Looks up the device address for ComponentId from the provider; with no provider or an empty
    ''' address it does nothing.
    ''' </summary>
    Public Overloads Sub ConnectToHardware() Implements IConsoleControlsManager.ConnectToHardware
        If _connectionProvider Is Nothing Then
            Return
        End If
        Dim conString = _connectionProvider.GetAddressForComponent(Me.ComponentId)
        If Not String.IsNullOrEmpty(conString) Then
            Me.ConnectToHardware(conString)
        End If


    End Sub

    Private Overloads Sub ConnectToHardware(port As String)


        ' A connection that is connecting or connected is left alone, so repeated calls do not
        ' replace a live link.
        If ConnectionStatus <> ConnectionState.Disconnected OrElse _connectionProvider Is Nothing Then Return

        ' Same address: the existing connection and its handler subscriptions are reused, and only
        ' Connect is called again.
        If _connection IsNot Nothing AndAlso _connection.Address = port Then
            ActivityLog.LogDebug(Me, "Reconnecting to hardware from console controls")
            _connection.Connect()
            Return
        End If

        ' The old connection is disconnected, kept from reconnecting on its own, and unhooked from
        ' status notifications before being replaced. Its ResponseReceived handler stays attached,
        ' but HandleMessage ignores senders other than _connection.
        If _connection IsNot Nothing Then
            _connection.Disconnect()
            _connection.IsAutoReconnect = False
            RemoveHandler _connection.PropertyChanged, AddressOf HandleConnectionChange
        End If
        Dim connection As IConnection = _connectionProvider.CreateConnection(port)
        _connection = connection

        ' An existing poller and watchdog are pointed at the new connection rather than recreated,
        ' so their settings and subscriptions carry over.
        If _poller IsNot Nothing Then
            Me.Poller.Connection = connection
        Else
            Me.Poller = New ConnectionPoller(_connection, AddressOf GetPollingRequests)
            Me.Poller.PollingInterval = _heartbeatInterval
        End If

        ' Start the watchdog
        If _connectionWatchdog IsNot Nothing Then
            Me.ConnectionWatchdog.Connection = connection
        Else
            Me.ConnectionWatchdog = New ConnectionWatchdog(connection, _watchdogTimeout, _watchdogTimeout)
        End If
        ' Handlers are attached before Connect, so status changes raised during connection already
        ' reach HandleConnectionChange.
        AddHandler _connection.ResponseReceived, AddressOf HandleMessage
        AddHandler _connection.PropertyChanged, AddressOf HandleConnectionChange
        _connection.Connect()
        ' Auto-reconnect follows the AutoConnect property for each newly created connection.
        _connection.IsAutoReconnect = AutoConnect

    End Sub

    ''' <summary>
    ''' Disconnect first sends the DISCONNECT opcode while the link is up and resets EStopStatus to
    ''' Unknown. The watchdog timer is then stopped, and the hardware is marked as not connected.
    ''' </summary>
    Public Sub DisconnectFromHardware() Implements IConsoleControlsManager.DisconnectFromHardware
        If _connection Is Nothing Then Return

        Me.Disconnect()

        _connection.Disconnect()
        If _connectionWatchdog IsNot Nothing Then
            _connectionWatchdog.StopTimer()
        End If
        Me.IsHardwareConnected = False
    End Sub

    ''' <summary>
    ''' Sends a HANDSHAKE event for this ComponentId with no arguments; nothing is sent while no
    ''' connection exists.
    ''' </summary>
    Public Sub Handshake() Implements IConsoleControlsManager.Handshake
        If _connection Is Nothing Then Return


        Dim handshakeCmd As String = ConsoleMessageConverter.ConvertEventToMessage(New ConsoleEvent(ConsoleOpcodes.HANDSHAKE,
                                                                                                     ComponentId,
                                                                                                     New List(Of String)))
        _connection.IssueRequest(handshakeCmd)
    End Sub

    Public Sub JogCalibration() Implements IConsoleControlsManager.JogCalibration
        If _connection Is Nothing Then Return
        Dim jogCalibrationCmd As String = ConsoleMessageConverter.ConvertEventToMessage(New ConsoleEvent(ConsoleOpcodes.JOG_CALIBRATION,
                                                                                                         ComponentId,
                                                                                                         New List(Of String)))
        _connection.IssueRequest(jogCalibrationCmd)
    End Sub

#End Region

#Region "Message Handling"

    ''' <summary>
    ''' A reply of exactly "1" means connected; any other text, such as "0", marks the hardware
    ''' disconnected. In that case the handshake and jog calibration are resent on every such
    ''' heartbeat until "1" arrives.
    ''' </summary>
    Private Sub HandleHeartbeat(evt As ConsoleEvent)
        If evt.Args.Count <> 1 Then Return
        Dim connected As Boolean = (evt.Args(0) = "1")
        Me.IsHardwareConnected = connected
        If Not connected Then
            ' Handshake workaround until Console firmware is updated
            Handshake()
            JogCalibration()
        End If
    End Sub

    Private Sub HandleInfo(evt As ConsoleEvent)
        If evt.Args.Count <> 1 Then Return
        Me.HardwareVersion = evt.Args(0)
    End Sub

    ''' <summary>
    ''' Called by the poller on each polling cycle; it returns a single HEARTBEAT request for this
    ''' component.
    ''' </summary>
    Private Function GetPollingRequests() As String()

        Return New String() {ConsoleMessageConverter.ConvertEventToMessage(New ConsoleEvent(ConsoleOpcodes.HEARTBEAT,
                                                                                      Me._componentId,
                                                                                      New List(Of String)))}

    End Function

    Public Sub HandleMessage(sender As Object, msg As String) Implements IConsoleControlsManager.HandleMessage

        ' Filters out responses from connections that have since been replaced.
        If sender IsNot _connection Then Return

        ' Declared as Object, so Opcode and Args below are resolved late-bound at run time.
        Dim evt As Object
        Try
            evt = ConsoleMessageConverter.ConvertMessageToEvent(msg)
        Catch ex As ArgumentException
            ActivityLog.LogWarn(Me, String.Format("Received invalid message from console - tossing message: {0}", msg))
            Return
        End Try


        If Not Me.OpcodeExpectedArgCount.ContainsKey(evt.Opcode) Then
            ActivityLog.LogWarn(Me, "Unknown opcode received: " & evt.Opcode.ToString())
            Return
        ElseIf Not evt.Args.Count = Me.OpcodeExpectedArgCount.Item(evt.Opcode) Then
            ActivityLog.LogWarn(Me, "Incorrect number of arguments received for opcode: " & evt.Opcode.ToString())
            Return
        End If

        ' The catch covers every dispatched handler, including the authorization-guarded cue
        ' handlers.
        Try
            Select Case evt.Opcode
                Case ConsoleOpcodes.DEADMAN_DOWN
                    ActivityLog.LogInfo(Me, "HTR pressed")
                    RaiseEvent DeadmanChange(True)

                Case ConsoleOpcodes.DEADMAN_UP
                    ActivityLog.LogInfo(Me, "HTR released")
                    RaiseEvent DeadmanChange(False)

                    ' loading next/prev cues has permissions tied to them.
                Case ConsoleOpcodes.LOAD_NEXT_CUE
                    ActivityLog.LogInfo(Me, "Next cue pressed")
                    HandleNextCue()

                Case ConsoleOpcodes.LOAD_PREV_CUE
                    ActivityLog.LogInfo(Me, "Prev cue pressed")
                    HandlePrevCue()

                Case ConsoleOpcodes.JOG_DOWN
                    ActivityLog.LogInfo(Me, "Jog HTR pressed")
                    HandleStartJoggingRequest()

                Case ConsoleOpcodes.JOG_UP
                    ActivityLog.LogInfo(Me, "Jog HTR released")
                    HandleEndJoggingRequest()

                Case ConsoleOpcodes.SET_JOG_SPEED
                    TryJogSpeedChange(evt.Args)

                Case ConsoleOpcodes.HEARTBEAT
                    HandleHeartbeat(CType(evt, ConsoleEvent))

                Case ConsoleOpcodes.INFO
                    HandleInfo(CType(evt, ConsoleEvent))

                Case ConsoleOpcodes.ESTOP_DOWN
                    HandleEstopDown()

                Case ConsoleOpcodes.ESTOP_UP
                    HandleEstopUp()

                Case Else
                    ActivityLog.LogWarn(Me, "Unhandled upcode received: " & evt.Opcode.ToString())

            End Select
        Catch ex As UnauthorizedAccessException
            ' Will already be logged
        End Try


    End Sub

    ''' <summary>
    ''' The aspect ties this handler to the RunCue permission; HandleMessage catches
    ''' UnauthorizedAccessException around the dispatch.
    ''' </summary>
    <AuthorizationAspect(PermissionName:="RunCue")>
    Private Sub HandleNextCue()
        RaiseEvent OnNextCueDown()
    End Sub

    <AuthorizationAspect(PermissionName:="RunCue")>
    Private Sub HandlePrevCue()
        RaiseEvent OnPrevCueDown()
    End Sub

    ''' <summary>
    ''' ESTOP_UP sets the status to Clear; the property setter suppresses repeats.
    ''' </summary>
    Private Sub HandleEstopUp()
        Me.EStopStatus = ShowstopperNode.ShowstopperNodeStatus.Clear
    End Sub

    Private Sub HandleEstopDown()
        Me.EStopStatus = ShowstopperNode.ShowstopperNodeStatus.Engaged
    End Sub

    ''' <summary>
    ''' Reacts only to Status changes. Reaching Connected clears the e-stop state, and every status
    ''' change is republished as a ConnectionStatus notification. It reads _connection rather than
    ''' the sender, and the previous connection is unhooked from this handler when it is replaced.
    ''' </summary>
    Private Sub HandleConnectionChange(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName <> "Status" Then Return
        If Me._connection.Status = ConnectionState.Connected Then
            Me.EStopStatus = ShowstopperNode.ShowstopperNodeStatus.Clear
        End If
        NotifyPropertyChanged("ConnectionStatus")
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Sends the DISCONNECT opcode before closing the link, then sets the e-stop state to Unknown
    ''' because the device can no longer report it.
    ''' </summary>
    Private Overloads Sub Disconnect()
        If _connection Is Nothing Then Return

        Dim disconnectCmd As String = ConsoleMessageConverter.ConvertEventToMessage(New ConsoleEvent(ConsoleOpcodes.DISCONNECT,
                                                                                                     ComponentId,
                                                                                                     New List(Of String)))
        _connection.IssueRequest(disconnectCmd)
        _connection.Disconnect()
        Me.EStopStatus = ShowstopperNode.ShowstopperNodeStatus.Unknown
    End Sub

    ''' <summary>
    ''' Runs when the current watchdog fires. It marks the e-stop state Unknown and stops jogging.
    ''' If the button flag is already clear, it still tells the jog module the button is up, then
    ''' raises HardwareConnectionLost.
    ''' </summary>
    Private Sub HandleConnectionTimeout(
        sender As ConnectionWatchdog,
        conn As IConnection
    ) Implements IConsoleControlsManager.HandleConnectionLost
        ActivityLog.LogWarn(Me, "Console Controls connection watchdog timed out")
        Me.EStopStatus = ShowstopperNode.ShowstopperNodeStatus.Unknown
        If Me.IsJogBtnDown Then
            HandleEndJoggingRequest()
        Else
            JogModule.JogButtonUp()
        End If
        RaiseEvent HardwareConnectionLost()
    End Sub

#End Region

    ''' <summary>
    ''' Returns a fixed display name for this component.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Console Controls"
    End Function

End Class
