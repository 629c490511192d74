' Hosts the web interface for a pendant. A Nancy HTTP host and a websocket-sharp server listen on
' loopback. A TCP proxy on the configured address and port forwards to both, and its whitelist
' holds only the pendant's address. StartServer runs the setup on a background thread. Once the
' listeners are up, handlers are attached to the show's stagehand collection and to every motor,
' motor group, Fx unit and spike, and StopServer detaches them again. Each handled change becomes
' a call on the static members of SpikeService, MotorServices or MotorGroupServices, passing the
' stagehand's ID with the new value, and position traffic from grouped motors is rate-limited.
Option Explicit On
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports Nancy.Hosting.Self
Imports WebSocketProxy
Imports WebSocketSharp.Server

Public Class WebServer
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Matches a dotted quad whose four parts each lie in 0 to 255, so a fourth part of 256, a
    ''' missing part or surrounding spaces all fail. LocalAddress uses it to decide whether the
    ''' show's address can be handed to IPAddress.Parse.
    ''' </summary>
    Private Const IPREGEX As String = "^(?:(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.){3}(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)$"
    ''' <summary>
    ''' Shared by UpdateGroupedMotorPosition, which keeps one timer per motor, and
    ''' SendGroupChildPositionUpdate, which keeps one timer for all groups.
    ''' </summary>
    Private Const GROUPED_MOTOR_UPDATE_THROTTLE As Integer = 100 'how often the client gets a position update in milliseconds.
    Private Const DEFAULT_IP As String = "192.168.10.245"

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Private WithEvents _show As Zenletix.SpikemarkCore.Show
    ''' <summary>
    ''' Declared as Object, so IsMatch in LocalAddress is resolved at run time against the Regex
    ''' built from IPREGEX.
    ''' </summary>
    Private ReadOnly _pattern As Object = New Regex(IPREGEX)
    Private _webThread As System.Threading.Thread
    ''' <summary>
    ''' Backing field for the lazily created singleton returned by Instance.
    ''' </summary>
    Private Shared _instance As WebServer
    Private _localPort As Integer
    Private _httpServer As NancyHost
    Private _socketServer As WebSocketServer
    Private _proxyServer As TcpProxyServer
    Private _bootstrapper As CustomBootstrapper
    ''' <summary>
    ''' Copied into EnableWhiteList when the proxy is built. It is never changed in this class, so
    ''' the proxy only accepts the pendant's address.
    ''' </summary>
    Private _lockDown As Boolean = True
    Private _pendant As Pendant
    Private _starting As Boolean = False
    Private _serverStatus As ServerStates = ServerStates.Disabled
    ''' <summary>
    ''' A fixed time long past, used as the first "last sent" time for a motor, so the first
    ''' position update of every grouped motor passes the throttle.
    ''' </summary>
    Private _defaultPreviousTime As New DateTime(1995, 4, 10)

    ''' <summary>
    ''' Holds the time each grouped motor last had its position sent. Entries are added on first use
    ''' and kept for the life of the server object.
    ''' </summary>
    Private _updateMotorPosDict As New Dictionary(Of Zenletix.SpikemarkCore.Motor, DateTime)
    ''' <summary>
    ''' Holds one last-send time for all groups with more than six active motors, so a busy group
    ''' can delay another group's child table.
    ''' </summary>
    Private _previousTime As New DateTime(1995, 4, 10)

    Sub New()
        ' Setting the property rather than the field raises PropertyChanged for Pendant during
        ' construction.
        Pendant = New Pendant(1000)
        ' Default public port for the proxy. The backends always use 8081 and 8082, whatever this
        ' value is.
        _localPort = 8080

    End Sub

    Property Pendant() As Pendant
        Get
            Return _pendant
        End Get
        Set(value As Pendant)
            _pendant = value
            NotifyPropertyChanged("Pendant")
        End Set
    End Property

    Public Shared ReadOnly Property Instance() As WebServer
        Get
            ' On first access, creates the single instance and logs that it was created. Later
            ' calls return the same object.
            If _instance Is Nothing Then
                _instance = New WebServer()
                ActivityLog.Instance.AddLogItem(New LogItem("Web Server", "New Instance Created", TraceEventType.Information))
            End If
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' Must be set before StartServer. The bootstrapper, the show handlers and the stagehand
    ''' registration all read it, and StopServer needs the same show to detach its handlers.
    ''' </summary>
    Public Property WebShow() As Zenletix.SpikemarkCore.Show
        Get
            Return _show
        End Get
        Set(value As Zenletix.SpikemarkCore.Show)
            _show = value
        End Set
    End Property

    Public ReadOnly Property LocalAddress() As String
        Get
            ' Reads the address from the Show singleton, not from WebShow. If the value is
            ' missing, or the regex rejects it, the fixed default is used instead, so the caller
            ' always gets a dotted quad.
            Dim address As String = Zenletix.SpikemarkCore.Show.Instance.SpikemarkIPAddr
            If address Is Nothing Then
                Return DEFAULT_IP
            Else
                If Not _pattern.IsMatch(address) Then
                    Return DEFAULT_IP
                End If
                Return address
            End If
        End Get
    End Property

    Public Property LocalPort() As Integer
        Get
            Return _localPort
        End Get
        Set(value As Integer)
            ' Assigning the current value does nothing. Any real change marks the show as unsaved
            ' and raises PropertyChanged, but a running proxy keeps the port it was started with.
            If value <> _localPort Then
                _localPort = value
                Zenletix.SpikemarkCore.Show.Instance.IsDirty = True
                NotifyPropertyChanged("LocalPort")
            End If
        End Set
    End Property

    Public Property IsStarting As Boolean
        Get
            Return _starting
        End Get
        Private Set(value As Boolean)
            _starting = value
            NotifyPropertyChanged("IsStarting")
        End Set
    End Property

    Public Property ServerStatus() As ServerStates
        Get
            Return _serverStatus
        End Get
        Private Set(value As ServerStates)
            _serverStatus = value
            NotifyPropertyChanged("ServerStatus")
        End Set
    End Property

    ''' <summary>
    ''' Runs on the thread made by StartServer. It builds the three listeners, starts them, and only
    ''' after a successful start does it enable the pendant, attach show handlers and register
    ''' existing stagehands. If the start fails, it returns early with none of that done.
    ''' </summary>
    Private Sub WebThreadFunction()
        ActivityLog.Instance.AddLogItem(New LogItem("Web Server", String.Format("Connecting to: http://{0}:{1}", LocalAddress, LocalPort), TraceEventType.Information))

        ' A new bootstrapper on every start, built around the current WebShow.
        _bootstrapper = New CustomBootstrapper(WebShow)
        ' CreateAutomatically asks Nancy to create URL reservations for the host URI, so the host
        ' can bind without a reservation made beforehand.
        Dim nancyConfig = New HostConfiguration With {.UrlReservations = New UrlReservations With {.CreateAutomatically = True}}
        ' The HTTP backend stays on loopback port 8081. It must match HttpHost in the proxy
        ' configuration below.
        Dim nancyUri As New Uri("http://localhost:8081")

        Dim pendants As New List(Of String)
        ' The pendant's address is read once here. If it changes later, the whitelist only picks
        ' it up after a stop and a new start.
        pendants.Add(Pendant.PendantIP)

        ' The proxy's public side binds to LocalAddress and LocalPort. Parse gets a valid dotted
        ' quad because LocalAddress has already been checked against IPREGEX.
        Dim config = New TcpProxyConfiguration() With {
            .PublicHost = New Host() With {.IpAddress = Net.IPAddress.Parse(LocalAddress), .Port = LocalPort},
            .HttpHost = New Host() With {.IpAddress = Net.IPAddress.Loopback, .Port = 8081},
            .WebSocketHost = New Host() With {.IpAddress = Net.IPAddress.Loopback, .Port = 8082},
            .WhiteList = pendants,
            .EnableWhiteList = _lockDown}

        _httpServer = New NancyHost(nancyUri, _bootstrapper, nancyConfig)
        ' The socket server listens only on loopback, so clients reach it through the proxy and its
        ' whitelist. The port must match WebSocketHost in the proxy configuration.
        _socketServer = New WebSocketServer("ws://127.0.0.1:8082")
        ' The socket server only sees connections relayed by the proxy, so it has to accept
        ' forwarded requests.
        _socketServer.AllowForwardedRequest = True
        ' Each service gets a factory, so every client session gets its own service object that
        ' holds the server reference used for broadcasts.
        _socketServer.AddWebSocketService(Of SpikeService)(SpikeService.Path, Function() New SpikeService(_socketServer))
        _socketServer.AddWebSocketService(Of MotorServices)(MotorServices.Path, Function() New MotorServices(_socketServer))
        _socketServer.AddWebSocketService(Of MotorMotionServices)(MotorMotionServices.Path, Function() New MotorMotionServices(_socketServer))
        _socketServer.AddWebSocketService(Of MotorGroupServices)(MotorGroupServices.Path, Function() New MotorGroupServices(_socketServer))
        _proxyServer = New TcpProxyServer(config)

        ' The two backends start before the proxy, so the proxy never relays to a listener that is
        ' not up yet. A listener that cannot start (its port taken) closes the others again and
        ' leaves the server Disabled, so StartServer can try again.
        Try
            _httpServer.Start()
            _socketServer.Start()
            _proxyServer.Start()
        Catch ex As Exception
            ActivityLog.Instance.AddLogItem(New LogItem("Web Server", $"Could not start: {ex.Message}", TraceEventType.Error))
            _httpServer.Stop()
            _socketServer.Stop()
            _proxyServer.Dispose()
            IsStarting = False
            ServerStatus = ServerStates.Disabled
            Return
        End Try

        ' Reached only after all three listeners have started. From here on, the pendant counts as
        ' enabled and the status is Enabled, while IsStarting stays True until StopServer.
        Pendant.Enabled = True
        ServerStatus = ServerStates.Enabled

        ' Handlers go on the collection before the existing stagehands are walked. A stagehand
        ' added between the two steps can therefore be registered twice, once by each path.
        AddShowHandlers()
        RegisterExistingStagehands()

        Try
            ' Called once the services are registered and listening. A NullReferenceException
            ' thrown here is caught so it does not end the web thread.
            MotorServices.GetPendantVersion()
        Catch ex As NullReferenceException

        End Try


    End Sub

    Public Sub StartServer()
        ' IsStarting is reset by StopServer, or when a listener cannot start. It stays True while
        ' the server runs, so repeated calls start no second thread.
        If Not IsStarting Then
            IsStarting = True
            ServerStatus = ServerStates.Starting
            ' A new thread is made on every start. StartServer returns at once, and ServerStatus
            ' reports whether the start succeeded.
            _webThread = New Thread(New ThreadStart(AddressOf WebThreadFunction))
            _webThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Assumes a start has completed. Before the first start, the server fields are still Nothing.
    ''' The order is: detach handlers, disable the pendant, stop the backends, clear the services'
    ''' server references, then close the proxy.
    ''' </summary>
    Public Sub StopServer()

        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Stopping Webserver", TraceEventType.Information))
        RemoveShowHandlers()
        UnregisterExistingStagehands()
        Pendant.Enabled = False
        _httpServer.Stop()
        _socketServer.Stop()
        ' A stopped server takes no broadcasts: the services hold none until the pendant connects
        ' to the next one.
        SpikeService.SocketServer = Nothing
        MotorServices.SocketServer = Nothing
        MotorMotionServices.SocketServer = Nothing
        MotorGroupServices.SocketServer = Nothing
        ' The proxy is disposed rather than stopped, so each start builds a new TcpProxyServer.
        _proxyServer.Dispose()
        IsStarting = False
        ServerStatus = ServerStates.Disabled

    End Sub

    ''' <summary>
    ''' Attaches handlers to every stagehand already in the show, including their spikes. ToList
    ''' walks a snapshot, so changes made to the collection during the loop do not break the
    ''' enumeration.
    ''' </summary>
    Private Sub RegisterExistingStagehands()
        For Each sh As Zenletix.SpikemarkCore.Stagehand In _show.Stagehands.ToList
            ' Groups are tested first. A group registers its child motors itself.
            Dim g As Zenletix.SpikemarkCore.MotorGroup = TryCast(sh, Zenletix.SpikemarkCore.MotorGroup)
            If g IsNot Nothing Then
                RegisterMotorGroup(g, True)
            End If
            Dim m As Zenletix.SpikemarkCore.Motor = TryCast(sh, Zenletix.SpikemarkCore.Motor)
            ' The g Is Nothing test keeps a stagehand that is both a group and a motor from also
            ' getting the motor handlers. AddHandler attaches the same delegate again each time it
            ' is called, so a second registration would double every message.
            If m IsNot Nothing AndAlso g Is Nothing Then
                RegisterMotor(m, True)
            End If
            ' The Fx test does not depend on the other two, so a stagehand that is also an Fx gets
            ' both kinds of handler.
            Dim fx As Zenletix.SpikemarkCore.Fx = TryCast(sh, Zenletix.SpikemarkCore.Fx)
            If fx IsNot Nothing Then
                RegisterFx(fx)
            End If
        Next

    End Sub

    ''' <summary>
    ''' The counterpart of RegisterExistingStagehands: a stopped server hears no more from the
    ''' show's motors, groups, Fx units and spikes, and a new start registers them only once.
    ''' </summary>
    Private Sub UnregisterExistingStagehands()
        For Each sh As Zenletix.SpikemarkCore.Stagehand In _show.Stagehands.ToList
            Dim g As Zenletix.SpikemarkCore.MotorGroup = TryCast(sh, Zenletix.SpikemarkCore.MotorGroup)
            If g IsNot Nothing Then
                UnregisterMotorGroup(g, True)
            End If
            Dim m As Zenletix.SpikemarkCore.Motor = TryCast(sh, Zenletix.SpikemarkCore.Motor)
            ' Mirrors the register path, so the motor handlers are only removed from stagehands
            ' that actually received them.
            If m IsNot Nothing AndAlso g Is Nothing Then
                UnregisterMotor(m, True)
            End If
            Dim fx As Zenletix.SpikemarkCore.Fx = TryCast(sh, Zenletix.SpikemarkCore.Fx)
            If fx IsNot Nothing Then
                UnregisterFx(fx)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Must be paired with RemoveShowHandlers. It is called once per successful start, after the
    ''' listeners are up.
    ''' </summary>
    Private Sub AddShowHandlers()
        AddHandler _show.Stagehands.StagehandAdded, AddressOf HandleStagehandAdded
        AddHandler _show.Stagehands.StagehandRemoved, AddressOf HandleStagehandRemoved
        AddHandler _show.Stagehands.MotorRemovedFromGroup, AddressOf ChildMotorRemoved
        AddHandler _show.Stagehands.MotorAddedToGroup, AddressOf ChildMotorAdded
        AddHandler _show.Stagehands.StagehandCollectionReset, AddressOf HandleRemoveAllStagehands
        ' Attached to the Pendant object current at start time. If Pendant is replaced while the
        ' server runs, RemoveShowHandlers detaches from the new object instead.
        AddHandler _pendant.PropertyChanged, AddressOf HandlePendantPropertyChanged
        AddHandler _show.Stagehands.CollectionChanged, AddressOf HandleStagehandCollectionChanged
    End Sub

    ''' <summary>
    ''' Reads _show and _pendant again, so it only detaches the handlers that AddShowHandlers
    ''' attached if neither field was replaced in between.
    ''' </summary>
    Private Sub RemoveShowHandlers()
        RemoveHandler _show.Stagehands.StagehandAdded, AddressOf HandleStagehandAdded
        RemoveHandler _show.Stagehands.StagehandRemoved, AddressOf HandleStagehandRemoved
        RemoveHandler _show.Stagehands.MotorRemovedFromGroup, AddressOf ChildMotorRemoved
        RemoveHandler _show.Stagehands.MotorAddedToGroup, AddressOf ChildMotorAdded
        RemoveHandler _show.Stagehands.StagehandCollectionReset, AddressOf HandleRemoveAllStagehands
        RemoveHandler _pendant.PropertyChanged, AddressOf HandlePendantPropertyChanged
        RemoveHandler _show.Stagehands.CollectionChanged, AddressOf HandleStagehandCollectionChanged
    End Sub

#Region "show collection handlers"
    ''' <summary>
    ''' Only Add and Remove are handled here; Replace, Move and Reset do nothing. A full clear
    ''' reaches the clients through StagehandCollectionReset instead. Motors added here are
    ''' registered with their existing spikes, and removed ones are unregistered with theirs.
    ''' </summary>
    Private Sub HandleStagehandCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
            For Each item In e.NewItems
                ' CType throws if the collection ever holds something that is not a Stagehand,
                ' whereas TryCast below only sorts the kind.
                Dim sh As Zenletix.SpikemarkCore.Stagehand = CType(item, Zenletix.SpikemarkCore.Stagehand)

                Dim g As Zenletix.SpikemarkCore.MotorGroup = TryCast(sh, Zenletix.SpikemarkCore.MotorGroup)
                If g IsNot Nothing Then
                    ' The True flag registers the group's and the motors' existing spikes as well,
                    ' which also sends each spike to SpikeService.
                    RegisterMotorGroup(g, True)
                End If
                Dim m As Zenletix.SpikemarkCore.Motor = TryCast(sh, Zenletix.SpikemarkCore.Motor)
                If m IsNot Nothing AndAlso g Is Nothing Then
                    RegisterMotor(m, True)
                End If
                Dim fx As Zenletix.SpikemarkCore.Fx = TryCast(sh, Zenletix.SpikemarkCore.Fx)
                If fx IsNot Nothing Then
                    RegisterFx(fx)
                End If
            Next
        End If

        ' Handlers are detached before the client removal is sent. For a group, its child motors
        ' are detached too, and clients are told that the spikes are gone.
        If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
            For Each item In e.OldItems
                Dim sh As Zenletix.SpikemarkCore.Stagehand = CType(item, Zenletix.SpikemarkCore.Stagehand)

                Dim g As Zenletix.SpikemarkCore.MotorGroup = TryCast(sh, Zenletix.SpikemarkCore.MotorGroup)
                If g IsNot Nothing Then
                    UnregisterMotorGroup(g, True)
                    MotorGroupServices.RemoveGroup(g.ID)
                End If

                Dim m As Zenletix.SpikemarkCore.Motor = TryCast(sh, Zenletix.SpikemarkCore.Motor)
                If m IsNot Nothing AndAlso g Is Nothing Then
                    UnregisterMotor(m, True)
                    ' The second argument says whether the removed motor still belongs to a group.
                    ' It is looked up after the motor has left the collection.
                    MotorServices.RemoveMotor(m.ID, _show.Stagehands.GetGroupMotorFromChildMotor(m) IsNot Nothing)
                End If

                Dim fx As Zenletix.SpikemarkCore.Fx = TryCast(sh, Zenletix.SpikemarkCore.Fx)
                If fx IsNot Nothing Then
                    UnregisterFx(fx)
                    MotorServices.RemoveFx(fx.ID)
                End If
            Next
        End If
    End Sub
#End Region

#Region "Register/Unregister"
    ''' <summary>
    ''' Attaches the five motor handlers. When regSpike is True, it also registers each spike the
    ''' motor already has. Later spikes are picked up through HandleMotorsSpikeCollectionChanged.
    ''' </summary>
    Private Sub RegisterMotor(ByVal motor As Zenletix.SpikemarkCore.Motor, Optional regSpike As Boolean = False)
        AddHandler motor.PropertyChanged, AddressOf HandleMotorPropertyChanged
        AddHandler motor.Faults.PropertyChanged, AddressOf HandleMotorFaultsPropertyChanged
        AddHandler motor.Speed.PropertyChanged, AddressOf HandleMotorSpeedPropertyChanged
        AddHandler motor.Position.PropertyChanged, AddressOf HandleMotorPositionPropertyChanged
        AddHandler motor.Spikes.CollectionChanged, AddressOf HandleMotorsSpikeCollectionChanged
        If regSpike Then
            For Each spk In motor.Spikes
                RegisterSpike(spk)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes exactly what RegisterMotor added. If unregSpike is False, the spike handlers stay
    ''' attached and SpikeService keeps the spikes.
    ''' </summary>
    Private Sub UnregisterMotor(ByVal motor As Zenletix.SpikemarkCore.Motor, Optional unregSpike As Boolean = False)
        RemoveHandler motor.PropertyChanged, AddressOf HandleMotorPropertyChanged
        RemoveHandler motor.Faults.PropertyChanged, AddressOf HandleMotorFaultsPropertyChanged
        RemoveHandler motor.Speed.PropertyChanged, AddressOf HandleMotorSpeedPropertyChanged
        RemoveHandler motor.Position.PropertyChanged, AddressOf HandleMotorPositionPropertyChanged
        RemoveHandler motor.Spikes.CollectionChanged, AddressOf HandleMotorsSpikeCollectionChanged
        If unregSpike Then
            For Each spk In motor.Spikes
                UnregisterSpike(spk)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A group gets its own property, fault, speed and position handlers. Its child motors are
    ''' registered as motors with the same spike flag, so their own changes are reported per motor.
    ''' </summary>
    Private Sub RegisterMotorGroup(ByVal mg As Zenletix.SpikemarkCore.MotorGroup, Optional regSpike As Boolean = False)
        AddHandler mg.PropertyChanged, AddressOf HandleMotorGroupPropertyChanged
        AddHandler mg.Faults.PropertyChanged, AddressOf HandleMotorGroupFaultsPropertyChanged
        AddHandler mg.Speed.PropertyChanged, AddressOf HandleMotorGroupSpeedPropertyChanged
        AddHandler mg.Position.PropertyChanged, AddressOf HandleMotorGroupPositionPropertyChanged
        For Each m In mg.Motors
            RegisterMotor(m, regSpike)
        Next

    End Sub

    ''' <summary>
    ''' Detaches the group and every child motor currently in it. A motor that was moved out earlier
    ''' has already been handled by ChildMotorRemoved.
    ''' </summary>
    Private Sub UnregisterMotorGroup(ByVal mg As Zenletix.SpikemarkCore.MotorGroup, Optional unregSpike As Boolean = False)
        RemoveHandler mg.PropertyChanged, AddressOf HandleMotorGroupPropertyChanged
        RemoveHandler mg.Faults.PropertyChanged, AddressOf HandleMotorGroupFaultsPropertyChanged
        RemoveHandler mg.Speed.PropertyChanged, AddressOf HandleMotorGroupSpeedPropertyChanged
        RemoveHandler mg.Position.PropertyChanged, AddressOf HandleMotorGroupPositionPropertyChanged
        For Each m In mg.Motors
            UnregisterMotor(m, unregSpike)
        Next

    End Sub

    ''' <summary>
    ''' Fx units only get a PropertyChanged handler. Their outputs are not watched separately.
    ''' </summary>
    Private Sub RegisterFx(fx As Zenletix.SpikemarkCore.Fx)
        AddHandler fx.PropertyChanged, AddressOf HandleFxPropertyChanged

    End Sub

    Private Sub UnregisterFx(fx As Zenletix.SpikemarkCore.Fx)
        RemoveHandler fx.PropertyChanged, AddressOf HandleFxPropertyChanged
    End Sub

    ''' <summary>
    ''' Only tells MotorServices to clear its list. Handlers on the removed stagehands are not
    ''' detached here.
    ''' </summary>
    Private Sub HandleRemoveAllStagehands()
        MotorServices.RemoveAllMotors()
    End Sub

    ''' <summary>
    ''' A motor leaving a group loses its handlers and spikes, and the group's child list drops it.
    ''' Nothing here registers it again as a stand-alone motor.
    ''' </summary>
    Private Sub ChildMotorRemoved(motor As Zenletix.SpikemarkCore.Motor)
        UnregisterMotor(motor, True)
        MotorGroupServices.RemoveChildMotor(motor.ID)
    End Sub

    Private Sub ChildMotorAdded(motor As Zenletix.SpikemarkCore.Motor)
        RegisterMotor(motor, True)
        ' The motor must already belong to a group, because its group's ID is read from the Show
        ' singleton. Clients get a SimpleMotor snapshot built from the motor.
        MotorGroupServices.AddChildMotor(Zenletix.SpikemarkCore.Show.Instance.Stagehands.GetGroupMotorFromChildMotor(motor).ID, New SimpleMotor(motor))
    End Sub

    ''' <summary>
    ''' Only tells clients that the stagehand is gone. Detaching handlers is left to
    ''' HandleStagehandCollectionChanged, so the same removal can be sent once from each handler.
    ''' </summary>
    Private Sub HandleStagehandRemoved(sender As Zenletix.SpikemarkCore.Stagehand)
        Dim mg As Zenletix.SpikemarkCore.MotorGroup = TryCast(sender, Zenletix.SpikemarkCore.MotorGroup)
        Dim m As Zenletix.SpikemarkCore.Motor = TryCast(sender, Zenletix.SpikemarkCore.Motor)
        Dim fx As Zenletix.SpikemarkCore.Fx = TryCast(sender, Zenletix.SpikemarkCore.Fx)


        If mg IsNot Nothing Then
            MotorGroupServices.RemoveGroup(mg.ID)
        End If

        If m IsNot Nothing AndAlso mg Is Nothing Then
            ' Always sent as not grouped, unlike the removal sent from the collection-changed
            ' path.
            MotorServices.RemoveMotor(m.ID, False)
        End If

        If fx IsNot Nothing Then
            MotorServices.RemoveFx(fx.ID)
        End If

    End Sub

    ''' <summary>
    ''' Sends clients a full snapshot of a new stagehand. Every switch is turned into a Boolean by
    ''' testing for Activated, and connection by testing for Connected. Handlers are attached
    ''' separately by HandleStagehandCollectionChanged.
    ''' </summary>
    Private Sub HandleStagehandAdded(sender As Zenletix.SpikemarkCore.Stagehand)
        Dim mg As Zenletix.SpikemarkCore.MotorGroup = TryCast(sender, Zenletix.SpikemarkCore.MotorGroup)
        Dim m As Zenletix.SpikemarkCore.Motor = TryCast(sender, Zenletix.SpikemarkCore.Motor)
        Dim fx As Zenletix.SpikemarkCore.Fx = TryCast(sender, Zenletix.SpikemarkCore.Fx)

        If mg IsNot Nothing Then
            ' For a group, the False just before IsFaulted is fixed, and the group's state is
            ' reported only as IsFaulted.
            MotorGroupServices.NewGroupAdded(SimpleMotorGroup.Create(mg.ID, mg.Name, mg.Position.Value, mg.Position.STD, SimpleMotorGroup.PosUnitsToSymbols(mg.Position.Units),
                mg.Connection.Status.Equals(Zenletix.SpikemarkCore.ConnectionState.Connected), mg.Faults.DriveFault.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated),
                mg.Faults.BrakeFault.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), mg.Faults.UltimateLimitSwitch.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated),
                mg.Faults.FwdLimitSwitch.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), mg.Faults.RevLimitSwitch.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated),
                mg.Faults.EStop, mg.Speed.DefaultValue, mg.Speed.DefaultAccel, mg.Speed.MinJoggingPercentage, mg.Speed.MaxJoggingPercentage, mg.Active, False,
                mg.State.IsFaulted))
        End If
        If m IsNot Nothing AndAlso mg Is Nothing Then
            MotorServices.NewMotorAdded(
                SimpleMotor.Create(m.ID, m.Name, m.Spikes, m.Position.Value, SimpleMotor.PosUnitsToSymbols(m.Position.Units),
                                    m.Connection.Status.Equals(Zenletix.SpikemarkCore.ConnectionState.Connected), m.Faults.DriveFault.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated),
                                    m.Faults.BrakeFault.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), m.Faults.UltimateLimitSwitch.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated),
                                    m.Faults.FwdLimitSwitch.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), m.Faults.RevLimitSwitch.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated),
                                    m.Faults.EStop, m.Position.MaxForward, m.Position.MinReverse, m.Active, m.Speed.DefaultValue, m.Speed.DefaultAccel, m.Speed.MinJoggingPercentage, m.Speed.MaxJoggingPercentage, Object.ReferenceEquals(m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.PositionError), m.State), Object.ReferenceEquals(m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.GroupError), m.State),
                                    m.Faults.FwdInterlock.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), m.Faults.RevInterlock.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), m.Faults.AllStopInterlock.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated),
                                    m.Faults.ExternalFault.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), m.Faults.XGrooveSwitch.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), Object.ReferenceEquals(m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.OverWeight), m.State), Object.ReferenceEquals(m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.UnderWeight), m.State),
                                    Object.ReferenceEquals(m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.SoftStopping), m.State)))

        End If
        'if the fx unit has 4 outputs we have to send the motor add 4 times, once for each output.
        If fx IsNot Nothing Then
            MotorServices.NewFxAdded(New Models.SimpleFx(fx) With {.Output = 1, .OutputName = fx.Output1Name})
            MotorServices.NewFxAdded(New Models.SimpleFx(fx) With {.Output = 2, .OutputName = fx.Output2Name})
            MotorServices.NewFxAdded(New Models.SimpleFx(fx) With {.Output = 3, .OutputName = fx.Output3Name})
            MotorServices.NewFxAdded(New Models.SimpleFx(fx) With {.Output = 4, .OutputName = fx.Output4Name})
        End If

    End Sub
#End Region

#Region "PropertyChanged Handlers"
    ''' <summary>
    ''' Sends one targeted message per watched property name. Names that are not listed produce no
    ''' traffic.
    ''' </summary>
    Private Sub HandleFxPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim fx As Zenletix.SpikemarkCore.Fx = TryCast(sender, Zenletix.SpikemarkCore.Fx)
        If fx IsNot Nothing Then
            If e.PropertyName = "StagehandConnectionStateChanged" Then
                MotorServices.UpdateFxConnection(fx.Connection.Status.Equals(Zenletix.SpikemarkCore.ConnectionState.Connected), fx.ID)
                ' When the connection changes on an inactive unit, the active flag is sent as well
                ' as the connection status.
                If Not fx.Active Then
                    MotorServices.UpdateFxActive(fx.Active, fx.ID)
                End If
            End If
            If e.PropertyName = "Name" Then
                MotorServices.UpdateFxName(fx.Name, fx.ID)
            End If
            If e.PropertyName = "Output1Name" Then
                MotorServices.UpdateFxOutputName(fx.Output1Name, fx.ID, 1)
            End If
            If e.PropertyName = "Output2Name" Then
                MotorServices.UpdateFxOutputName(fx.Output2Name, fx.ID, 2)
            End If
            If e.PropertyName = "Output3Name" Then
                MotorServices.UpdateFxOutputName(fx.Output3Name, fx.ID, 3)
            End If
            If e.PropertyName = "Output4Name" Then
                MotorServices.UpdateFxOutputName(fx.Output4Name, fx.ID, 4)
            End If
            If e.PropertyName = "FxState" Then
                MotorServices.UpdateFxActive(fx.Active, fx.ID)
                ' An active unit in its EStop state reports the trip. Any other active state sends
                ' the connection status instead. An inactive unit only gets the active flag.
                If fx.Active Then
                    If Object.ReferenceEquals(fx.FxState, fx.states(Zenletix.SpikemarkCore.FxStates.FxState.FxStateEnum.EStop)) Then
                        MotorServices.FxEStopTripped(True, fx.ID)
                    Else
                        MotorServices.UpdateFxConnection(fx.Connection.Status.Equals(Zenletix.SpikemarkCore.ConnectionState.Connected), fx.ID)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub HandleMotorPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim motor As Zenletix.SpikemarkCore.Motor = TryCast(sender, Zenletix.SpikemarkCore.Motor)
        If motor IsNot Nothing Then
            ' Looked up on every event, so a motor that moves into or out of a group is reported
            ' with its current grouping.
            Dim isGrouped As Boolean = _show.Stagehands.GetGroupMotorFromChildMotor(motor) IsNot Nothing
            If e.PropertyName = "StagehandConnectionStateChanged" Then
                MotorServices.UpdateMotorConnection(motor.Connection.Status.Equals(Zenletix.SpikemarkCore.ConnectionState.Connected), motor.ID, isGrouped)
                ' For an inactive motor, a connection change is followed by the active flag.
                If Not motor.Active Then
                    MotorServices.UpdateActive(motor.Active, motor.ID, isGrouped)
                End If
            End If
            If e.PropertyName = "Name" Then
                MotorServices.UpdateMotorName(motor.Name, motor.ID, isGrouped)
            End If
            If e.PropertyName = "State" Then
                ' Only the State property sends the fault and interlock messages. Faults handled
                ' by HandleMotorFaultsPropertyChanged arrive separately.
                CheckMotorState(motor, isGrouped)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the active flag, then at most one state message for an active motor, in the ElseIf
    ''' order below. For example, if State is the SoftStopping entry, only StoppingTripped is sent.
    ''' If no listed state matches, the connection status is sent. An inactive motor gets only the
    ''' active flag.
    ''' </summary>
    Private Sub CheckMotorState(ByVal m As Zenletix.SpikemarkCore.Motor, ByVal isGrouped As Boolean)
        ' Each flag compares the current state object with the shared instance kept in States. The
        ' test works by object identity, not by value.
        Dim motorEStopped As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.EStop))
        Dim motorDriveFault As Boolean = Object.ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.DriveFault))
        Dim motorBusyFault As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.StagehandBusyFault))
        Dim motorPositionError As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.PositionError))
        Dim motorGroupError As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.GroupError))
        Dim motorIsConnected As Boolean = m.Connection.Status = Zenletix.SpikemarkCore.ConnectionState.Connected

        Dim motorOverweight As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.OverWeight))
        Dim motorUnderweight As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.UnderWeight))
        Dim motorXGrooveTriggered As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.XGroove))
        Dim motorAllStopInterlock As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.AllStopInterlock))
        Dim motorFwdInterlock As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.FwdInterlock))
        Dim motorRevInterlock As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.RevInterlock))
        Dim motorExternalFault As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.ExternalFault))
        Dim motorStopping As Boolean = ReferenceEquals(m.State, m.States(Zenletix.SpikemarkCore.MotorStates.MotorState.MotorStateEnum.SoftStopping))

        MotorServices.UpdateActive(m.Active, m.ID, isGrouped)
        If m.Active Then
            If motorStopping Then
                MotorServices.StoppingTripped(True, m.ID, isGrouped)
            ElseIf motorEStopped Then
                MotorServices.EStopTripped(True, m.ID, isGrouped)
            ElseIf motorDriveFault Or motorBusyFault Then
                MotorServices.DriveFaultTripped(True, m.ID, isGrouped)
            ElseIf motorPositionError Then
                MotorServices.UpdatePositionError(True, m.ID, isGrouped)
            ElseIf motorOverweight Then
                MotorServices.OverweightTriggered(True, m.ID, isGrouped)
            ElseIf motorUnderweight Then
                MotorServices.UnderweightTriggered(True, m.ID, isGrouped)
            ElseIf motorXGrooveTriggered Then
                MotorServices.XGrooveTriggered(True, m.ID, isGrouped)
            ElseIf motorAllStopInterlock Then
                MotorServices.AllStopInterlockTriggered(True, m.ID, isGrouped)
            ElseIf motorFwdInterlock Then
                MotorServices.FwdInterlockTriggered(True, m.ID, isGrouped)
            ElseIf motorRevInterlock Then
                MotorServices.RevInterlockTriggered(True, m.ID, isGrouped)
            ElseIf motorExternalFault Then
                MotorServices.ExternalFaultTriggered(True, m.ID, isGrouped)
            ElseIf motorGroupError Then
                MotorServices.UpdateGroupError(True, m.ID, isGrouped)
            Else
                MotorServices.UpdateMotorConnection(motorIsConnected, m.ID, isGrouped)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the three limit switches are forwarded from here. Each one is sent as True when the
    ''' switch is Activated, with the motor's grouping.
    ''' </summary>
    Private Sub HandleMotorFaultsPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim faults As Zenletix.SpikemarkCore.Faults = TryCast(sender, Zenletix.SpikemarkCore.Faults)
        If faults IsNot Nothing Then
            ' Faults.Stagehand is the motor that owns these faults. Its group is looked up to set
            ' the grouped flag.
            Dim isGrouped As Boolean = _show.Stagehands.GetGroupMotorFromChildMotor(faults.Stagehand) IsNot Nothing
            If e.PropertyName = "UltimateLimitSwitch" Then
                MotorServices.UltLimitTriggered(faults.UltimateLimitSwitch.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), faults.Stagehand.ID, isGrouped)
            End If
            If e.PropertyName = "FwdLimitSwitch" Then
                MotorServices.FwdLimitTriggered(faults.FwdLimitSwitch.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), faults.Stagehand.ID, isGrouped)
            End If
            If e.PropertyName = "RevLimitSwitch" Then
                MotorServices.RevLimitTriggered(faults.RevLimitSwitch.Equals(Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated), faults.Stagehand.ID, isGrouped)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Speed changes are sent without a grouped flag, unlike the other motor messages.
    ''' </summary>
    Private Sub HandleMotorSpeedPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim speed As Zenletix.SpikemarkCore.Speed = TryCast(sender, Zenletix.SpikemarkCore.Speed)
        If speed IsNot Nothing Then
            If e.PropertyName = "DefaultValue" Then
                MotorServices.UpdateMotorDefaultSpeed(speed.DefaultValue, speed.Stagehand.ID)
            End If
            If e.PropertyName = "DefaultAccel" Then
                MotorServices.UpdateMotorDefaultAcel(speed.DefaultAccel, speed.Stagehand.ID)
            End If
            If e.PropertyName = "MinJoggingPercentage" Then
                MotorServices.UpdateMotorMinJog(speed.MinJoggingPercentage, speed.Stagehand.ID)
            End If
            If e.PropertyName = "MaxJoggingPercentage" Then
                MotorServices.UpdateMotorMaxJog(speed.MaxJoggingPercentage, speed.Stagehand.ID)
            End If
        End If
    End Sub

    Private Sub HandleMotorPositionPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim position As Zenletix.SpikemarkCore.Position = TryCast(sender, Zenletix.SpikemarkCore.Position)
        If position IsNot Nothing Then
            Dim isGrouped As Boolean = _show.Stagehands.GetGroupMotorFromChildMotor(position.Stagehand) IsNot Nothing
            ' Value changes go through UpdateMotorsPosition, which may drop or throttle them. The
            ' other position properties are always sent.
            If e.PropertyName = "Value" Then
                UpdateMotorsPosition(position.Stagehand, isGrouped)
            End If
            If e.PropertyName = "Units" Then
                MotorServices.UpdateMotorPosUnits(SimpleMotor.PosUnitsToSymbols(position.Units), position.Stagehand.ID, isGrouped)
            End If
            If e.PropertyName = "MaxForward" Then
                MotorServices.UpdateMaxFwdPos(position.MaxForward, position.Stagehand.ID, isGrouped)
            End If
            If e.PropertyName = "MinReverse" Then
                MotorServices.UpdateMinRevPos(position.MinReverse, position.Stagehand.ID, isGrouped)
            End If
            If e.PropertyName = "PassedSoftFwd" Then
                ' While the motor is past the soft forward limit, clients are told so. Once it is
                ' back inside, the hardware forward limit switch state is sent instead, replacing
                ' the soft-limit message.
                If position.PassedSoftFwd Then
                    MotorServices.MotorPastSoftFwdLimit(position.Stagehand.ID, isGrouped)
                Else
                    ' The cast to Motor holds because this handler is only attached to the
                    ' Position of motors.
                    MotorServices.FwdLimitTriggered(CType(position.Stagehand, Zenletix.SpikemarkCore.Motor).Faults.FwdLimitSwitch = Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated, position.Stagehand.ID, isGrouped)
                End If
            End If
            If e.PropertyName = "PassedSoftRev" Then
                If position.PassedSoftRev Then
                    MotorServices.MotorPastSoftRevLimit(position.Stagehand.ID, isGrouped)
                Else
                    MotorServices.RevLimitTriggered(CType(position.Stagehand, Zenletix.SpikemarkCore.Motor).Faults.RevLimitSwitch = Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated, position.Stagehand.ID, isGrouped)
                End If
            End If
        End If
    End Sub

    Private Sub HandleMotorGroupPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim mg As Zenletix.SpikemarkCore.MotorGroup = TryCast(sender, Zenletix.SpikemarkCore.MotorGroup)
        If mg IsNot Nothing Then
            If e.PropertyName = "MotorGroupConnectionStateChanged" Then
                MotorGroupServices.UpdateConnection(mg.Connection.Status.Equals(Zenletix.SpikemarkCore.ConnectionState.Connected), mg.ID)
            End If
            If e.PropertyName = "Name" Then
                MotorGroupServices.UpdateGroupName(mg.Name, mg.ID)
            End If
            If e.PropertyName = "State" Then
                ' A group's fault state goes through MotorServices, using the group's ID with the
                ' grouped flag False, rather than through MotorGroupServices.
                MotorServices.UpdateGroupError(mg.State.IsFaulted, mg.ID, False)
            End If
        End If

    End Sub

    Private Sub HandleMotorGroupPositionPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim position As Zenletix.SpikemarkCore.GroupPosition = TryCast(sender, Zenletix.SpikemarkCore.GroupPosition)
        If position IsNot Nothing Then
            If e.PropertyName = "Units" Then
                MotorGroupServices.UpdateGroupPosUnits(SimpleMotorGroup.PosUnitsToSymbols(position.Units), position.Stagehand.ID)
            End If
            ' Either Value or STD sends both numbers together, then refreshes the group's child
            ' table, which may be throttled.
            If e.PropertyName = "Value" Or e.PropertyName = "STD" Then
                MotorGroupServices.UpdateGroupPosition(position.Value, position.STD, position.Stagehand.ID)
                ' The cast holds because this handler is only attached to the Position of motor
                ' groups.
                SendGroupChildPositionUpdate(CType(position.Stagehand, Zenletix.SpikemarkCore.MotorGroup))
            End If
        End If
    End Sub

    Private Sub HandleMotorGroupFaultsPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        'handle MotorGroup Faults Property Changed
        Dim faults As Zenletix.SpikemarkCore.GroupFaults = TryCast(sender, Zenletix.SpikemarkCore.GroupFaults)
        If faults IsNot Nothing Then
            If e.PropertyName = "DriveFault" Then
                MotorGroupServices.DriveFaultTripped(faults.DriveFault = Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated, faults.Stagehand.ID)
            End If
            If e.PropertyName = "BrakeFault" Then
                ' BrakeFault is sent through the same DriveFaultTripped call as DriveFault.
                MotorGroupServices.DriveFaultTripped(faults.BrakeFault = Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated, faults.Stagehand.ID)
            End If
            If e.PropertyName = "UltimateLimitSwitch" Then
                MotorGroupServices.UltLimitTriggered(faults.UltimateLimitSwitch = Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated, faults.Stagehand.ID)
            End If
            If e.PropertyName = "FwdLimitSwitch" Then
                MotorGroupServices.FwdLimitTriggered(faults.FwdLimitSwitch = Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated, faults.Stagehand.ID)
            End If
            If e.PropertyName = "RevLimitSwitch" Then
                MotorGroupServices.RevLimitTriggered(faults.RevLimitSwitch = Zenletix.SpikemarkCore.Stagehand.SwitchState.Activated, faults.Stagehand.ID)
            End If
            If e.PropertyName = "EStop" Then
                ' EStop is already a Boolean, so it is sent unchanged.
                MotorGroupServices.EStopTripped(faults.EStop, faults.Stagehand.ID)
            End If
        End If

    End Sub

    Private Sub HandleMotorGroupSpeedPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        'handle MotorGroup Speed property changed
        Dim speed As Zenletix.SpikemarkCore.GroupSpeed = TryCast(sender, Zenletix.SpikemarkCore.GroupSpeed)
        If speed IsNot Nothing Then

            ' Each speed property goes to its own group message with the group's ID. No other
            ' speed property is forwarded.
            If e.PropertyName = "DefaultValue" Then
                MotorGroupServices.DefaultSpeedChanged(speed.DefaultValue, speed.Stagehand.ID)
            End If

            If e.PropertyName = "DefaultAccel" Then
                MotorGroupServices.DefaultAcelChanged(speed.DefaultAccel, speed.Stagehand.ID)
            End If

            If e.PropertyName = "MinJoggingPercentage" Then
                MotorGroupServices.MinJogChanged(speed.MinJoggingPercentage, speed.Stagehand.ID)
            End If

            If e.PropertyName = "MaxJoggingPercentage" Then
                MotorGroupServices.MaxJogChanged(speed.MaxJoggingPercentage, speed.Stagehand.ID)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Keeps spike handlers in step with a motor's spike list as spikes are added and removed.
    ''' Replace, Move and Reset are ignored, so spikes changed that way keep or lack handlers as
    ''' they were.
    ''' </summary>
    Private Sub HandleMotorsSpikeCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
            For Each item In e.NewItems
                Dim spk As Zenletix.SpikemarkCore.Spikes.Spike = CType(item, Zenletix.SpikemarkCore.Spikes.Spike)
                RegisterSpike(spk)
            Next
        End If
        If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
            For Each item In e.OldItems
                Dim spk As Zenletix.SpikemarkCore.Spikes.Spike = CType(item, Zenletix.SpikemarkCore.Spikes.Spike)
                UnregisterSpike(spk)
            Next
        End If
    End Sub

    Private Sub RegisterSpike(s As Zenletix.SpikemarkCore.Spikes.Spike)
        AddHandler s.PropertyChanged, AddressOf HandleSpikePropertyChanged
        ' The owning stagehand is found through the show. If there is none, the handler is still
        ' attached, but SpikeService is not told about the spike.
        Dim sh = _show.Stagehands.GetBySpike(s)
        If sh IsNot Nothing Then
            SpikeService.AddSpike(sh.ID, s)
        End If
    End Sub

    Private Sub UnregisterSpike(s As Zenletix.SpikemarkCore.Spikes.Spike)
        RemoveHandler s.PropertyChanged, AddressOf HandleSpikePropertyChanged
        ' Removes by spike ID only, so no owner lookup is needed.
        SpikeService.RemoveSpike(s.ID)

    End Sub

    Private Sub HandleSpikePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim s As Zenletix.SpikemarkCore.Spikes.Spike = TryCast(sender, Zenletix.SpikemarkCore.Spikes.Spike)
        If s IsNot Nothing Then
            ' Only Value and Name are forwarded, each keyed by the spike's ID.
            If e.PropertyName = "Value" Then
                SpikeService.UpdateSpikeValue(s.Value, s.ID)
            End If
            If e.PropertyName = "Name" Then
                SpikeService.UpdateSpikeName(s.Name, s.ID)
            End If
        End If
    End Sub

#End Region

    Private Sub HandlePendantPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "SelectedStageHand" Then
            ' Each change of the pendant's selected stagehand is passed on, so clients can follow
            ' the selection.
            MotorServices.ChangeSelectedMotor(Pendant.SelectedStageHand)
        End If
    End Sub

    ''' <summary>
    ''' An ungrouped motor sends every position change straight away. A grouped motor goes through
    ''' the throttle only when the pendant has a motor group selected, and otherwise also sends
    ''' straight away. And evaluates both sides, so the group lookup runs on every call.
    ''' </summary>
    Private Sub UpdateMotorsPosition(motor As Zenletix.SpikemarkCore.Motor, isGrouped As Boolean)
        If isGrouped And Pendant.GetSelectedMotorGroup() IsNot Nothing Then
            UpdateGroupedMotorPosition(motor, isGrouped)
        Else
            MotorServices.UpdateMotorPosition(motor.Position.Value, motor.ID, isGrouped)
        End If

    End Sub

    ''' <summary>
    ''' Sends grouped positions only while the pendant does not allow motion. While motion is
    ''' allowed, these updates are dropped. The updates are throttled per motor: with changes at 0,
    ''' 40 and 120 ms, the sends happen at 0 and 120 ms.
    ''' </summary>
    Private Sub UpdateGroupedMotorPosition(motor As Zenletix.SpikemarkCore.Motor, isGrouped As Boolean)
        If Not Pendant.MotionAllowed Then
            ' Adding the fixed old time makes the first check pass, so a motor's first update is
            ' never held back.
            If _updateMotorPosDict.ContainsKey(motor) = False Then _updateMotorPosDict.Add(motor, _defaultPreviousTime)

            Dim now As DateTime = DateTime.Now

            'test to see if its time to let the client know of the updated position of a grouped motor.
            If (now - _updateMotorPosDict(motor)).TotalMilliseconds < GROUPED_MOTOR_UPDATE_THROTTLE Then
                Return
            End If
            ' The time is stored only when an update is sent. Dropped updates do not restart the
            ' 100 ms window.
            _updateMotorPosDict(motor) = now

            MotorServices.UpdateMotorPosition(motor.Position.Value, motor.ID, isGrouped)
        End If
    End Sub

    ''' <summary>
    ''' Groups with six or fewer active motors send the child table on every position change. Larger
    ''' groups share the single _previousTime, so with changes at 0, 50 and 110 ms only the first
    ''' and last are sent.
    ''' </summary>
    Private Sub SendGroupChildPositionUpdate(mg As Zenletix.SpikemarkCore.MotorGroup)
        ' The limit counts active motors, but the table below lists every motor in the group.
        If mg.ActiveMotors.Count <= 6 Then
            MotorGroupServices.UpdateChildrenPosition(CreateMotorGroupString(mg), mg.ID)
        Else
            Dim now As DateTime = DateTime.Now

            If (now - _previousTime).TotalMilliseconds < GROUPED_MOTOR_UPDATE_THROTTLE Then Return

            _previousTime = now
            MotorGroupServices.UpdateChildrenPosition(CreateMotorGroupString(mg), mg.ID)

        End If

    End Sub

    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Builds an HTML table with two motors per row, each shown as a name cell and a position cell.
    ''' With three motors, the rows are motors 0 and 1, then motor 2 alone. An empty group gives
    ''' just the table tags. Inactive motors get the strikethrough class on their name.
    ''' </summary>
    Private Function CreateMotorGroupString(mg As Zenletix.SpikemarkCore.MotorGroup) As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("<table class=""table table-striped"">")
        For i As Integer = 0 To mg.Motors.Count - 1 Step 2
            sb.Append("<tr>")
            If mg.Motors(i).Active Then
                sb.AppendFormat("<td>{0}</td>", mg.Motors(i).Name)
            Else
                sb.AppendFormat("<td class=""strikethrough"">{0}</td>", mg.Motors(i).Name)
            End If
            ' N2 formats the position with two decimals, so 1.5 becomes 1.50, followed by the unit
            ' symbol.
            sb.AppendFormat("<td>{0:N2}{1}</td>", mg.Motors(i).Position.Value, mg.Motors(i).Position.Symbol)
            ' This only checks that a second motor exists on an odd count, because Step 2 already
            ' keeps i within range.
            If i + 1 < mg.Motors.Count Then
                If mg.Motors(i + 1).Active Then
                    sb.AppendFormat("<td>{0}</td>", mg.Motors(i + 1).Name)
                Else
                    sb.AppendFormat("<td class=""strikethrough"">{0}</td>", mg.Motors(i + 1).Name)
                End If
                sb.AppendFormat("<td>{0:N2}{1}</td>", mg.Motors(i + 1).Position.Value, mg.Motors(i + 1).Position.Symbol)
                sb.Append("</tr>")
            Else
                sb.Append("</tr>")
            End If
        Next
        sb.Append("</table>")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The values a ServerStatus change can carry. StartServer, WebThreadFunction and StopServer
    ''' drive the value from one state to the next.
    ''' </summary>
    Public Enum ServerStates
        Disabled = 0
        Starting = 1
        Enabled = 2
    End Enum

End Class
