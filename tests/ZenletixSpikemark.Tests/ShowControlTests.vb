Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Jogging

<Collection("Show")>
Public Class ShowControlTests
    Inherits ShowTestBase

#Region "Console on its serial port"
    ''' <summary>
    ''' The console at the far end of the serial cable: it reads what the program writes and writes
    ''' its own messages back, answering each heartbeat while it is alive.
    ''' </summary>
    Private Class ConsoleOnSerialPort
        Implements ISerialPort

        ''' <summary>
        ''' Every line the program writes to the console, in order, for tests to inspect.
        ''' </summary>
        Public ReadOnly Received As New ConcurrentQueue(Of String)
        ''' <summary>
        ''' Messages from the console to the program; ReadLine takes from here.
        ''' </summary>
        Private ReadOnly _toProgram As New BlockingCollection(Of String)
        ''' <summary>
        ''' While False the console stops answering heartbeats, which is how the timeout tests make
        ''' it go silent.
        ''' </summary>
        Public Property Alive As Boolean = True
        Public Property Name As String = "COM104"
        ''' <summary>
        ''' Set once the program writes a handshake; it is echoed as the last field of each
        ''' heartbeat reply, 0 before and 1 after.
        ''' </summary>
        Public Property HandshakeDone As Boolean

        Public Event DataReceived() Implements ISerialPort.DataReceived
        Public Property ReadTimeout As Integer Implements ISerialPort.ReadTimeout
        Public Property WriteTimeout As Integer Implements ISerialPort.WriteTimeout
        ''' <summary>
        ''' ";" ends each message, matching the trailing ";" that ReadLine strips.
        ''' </summary>
        Public Property NewLine As String = ";" Implements ISerialPort.NewLine
        Public Property DtrEnable As Boolean Implements ISerialPort.DtrEnable
        Public ReadOnly Property IsOpen As Boolean Implements ISerialPort.IsOpen

        ''' <summary>
        ''' The message is queued before DataReceived is raised, so the handler finds it; raising on
        ''' a pool task keeps the program's read off the sender's thread.
        ''' </summary>
        Public Sub Send(message As String)
            _toProgram.Add(message)
            Task.Run(Sub() RaiseEvent DataReceived())
        End Sub

        Public Function GetPortNames() As List(Of String) Implements ISerialPort.GetPortNames
            Return New List(Of String) From {Name}
        End Function

        Public Sub Open(port As String, baudRate As Integer) Implements ISerialPort.Open
            _IsOpen = True
        End Sub

        Public Sub Close() Implements ISerialPort.Close
            _IsOpen = False
        End Sub

        Public Sub Clear() Implements ISerialPort.Clear
        End Sub

        Public Function BytesToRead() As Integer Implements ISerialPort.BytesToRead
            ' Counts characters still queued, e.g. "6,0;" and "7,0;" waiting give 8; an empty
            ' queue gives 0.
            Return _toProgram.Sum(Function(m) m.Length)
        End Function

        Public Function ReadLine() As String Implements ISerialPort.ReadLine
            Dim message As String = Nothing
            ' Waits at most ReadTimeout milliseconds and, like a serial port with nothing to read,
            ' throws TimeoutException; a timeout of 0 does not wait at all.
            If Not _toProgram.TryTake(message, ReadTimeout) Then Throw New TimeoutException()
            ' Strips the terminator, so the program sees "6,0" for "6,0;".
            Return message.TrimEnd(";"c)
        End Function

        Public Sub WriteLine(data As String) Implements ISerialPort.WriteLine
            Dim evt = ConsoleMessageConverter.ConvertMessageToEvent(data)
            Received.Enqueue(data)
            If evt.Opcode = ConsoleOpcodes.HANDSHAKE Then HandshakeDone = True
            ' Answers a heartbeat with the console's own heartbeat, carrying 1 once the handshake
            ' is done, so the program's watchdog keeps hearing the console until Alive is cleared.
            If evt.Opcode = ConsoleOpcodes.HEARTBEAT AndAlso Alive Then Send($"15,0,{If(HandshakeDone, 1, 0)};")
        End Sub
    End Class

    ''' <summary>
    ''' Serves the fake ports by component id, so connections the program opens land on the test's
    ''' consoles.
    ''' </summary>
    Private Class ConsolePortProvider
        Inherits ConnectionProviderBase

        Private ReadOnly _ports As Dictionary(Of Integer, ConsoleOnSerialPort)

        Public Sub New(ports As Dictionary(Of Integer, ConsoleOnSerialPort))
            _ports = ports
            ' Component ids map to port names, which CreateConnection later uses to find the port
            ' again.
            IdToAddressMapping = ports.ToDictionary(Function(p) p.Key, Function(p) p.Value.Name)
        End Sub

        Public Overrides Property IdToAddressMapping As Dictionary(Of Integer, String)

        Protected Overrides ReadOnly Property DefaultAddressMapping As Dictionary(Of Integer, String)
            Get
                ' The default and current mappings are the same dictionary.
                Return IdToAddressMapping
            End Get
        End Property

        Public Overrides Function CreateConnection(address As String) As IConnection
            ' Single finds the port by name, so each fake port needs its own name: the go-button
            ' test renames its go port COM100 because the console keeps the default COM104.
            Return New ConnectionSerial(_ports.Values.Single(Function(p) p.Name = address)) With {.Address = address}
        End Function
    End Class

    ''' <summary>
    ''' Builds the console as the program wires it: its controls manager under a console manager over
    ''' the show's playbacks, connected through the console's serial ports as its Connect command
    ''' does. The console announces itself with a heartbeat and is handshaken.
    ''' </summary>
    Private Shared Function ConnectConsole(console As ConsoleOnSerialPort, ParamArray playbackPorts As ConsoleOnSerialPort()) As ConsoleControlsManager
        Dim controls As New ConsoleControlsManager(New JogModule())
        Dim manager As New ConsoleManager(Show.Instance.PlaybackManager, controls)
        ' Playback ports are keyed by position from 1, e.g. the first port passed gets id 1,
        ' matching playback 1.
        Dim ports = playbackPorts.ToDictionary(Function(p) Array.IndexOf(playbackPorts, p) + 1)
        ' The console itself is keyed by the controls manager's component id; a clash with a
        ' playback id would make Add throw.
        ports.Add(controls.ComponentId, console)
        controls.ConnectionProvider = New ConsolePortProvider(ports)
        ' The playback manager gets the same provider, so playback connections also go through the
        ' fake ports.
        Show.Instance.PlaybackManager.ConnectionProvider = controls.ConnectionProvider
        manager.ConnectConsole()
        ' The link must be connected before the console speaks, so the heartbeat below is read.
        Assert.True(WaitFor(Function() controls.ConnectionStatus = ConnectionState.Connected))
        ' The console's first heartbeat carries 0, as no handshake has been written yet.
        console.Send("15,0,0;")
        ' Both sides must agree: the fake saw the program's handshake, and the program reports the
        ' hardware connected.
        Assert.True(WaitFor(Function() console.HandshakeDone AndAlso Equals(controls.IsHardwareConnected, True)), "no handshake")
        Return controls
    End Function

    <Fact>
    Public Sub ConsoleButtonsReachTheShowOverTheSerialLink()
        Dim playbacks = Show.Instance.PlaybackManager
        Dim pb = playbacks.AddPlayback()
        ' Two cues with go triggers on the same playback give the next-cue button somewhere to go.
        Dim first As New Cue(1), second As New Cue(2)
        Show.Instance.Cues.Add(first)
        Show.Instance.Cues.Add(second)
        first.AddNewPlaybackGoTrigger(pb)
        second.AddNewPlaybackGoTrigger(pb)
        playbacks.LoadCue(first)
        Dim console As New ConsoleOnSerialPort()
        Dim controls = ConnectConsole(console)
        Try
            ' Unreadable text and a deadman with an argument it does not take are dropped in turn.
            console.Send("hello;")
            console.Send("6,0,1;")
            console.Send("16,0;")
            ' The e-stop message was sent after the two dropped ones, so seeing it engage also
            ' shows the reader kept going past them.
            Assert.True(WaitFor(Function() controls.EStopStatus = ShowstopperNode.ShowstopperNodeStatus.Engaged))
            ' An engaged e-stop does not turn on hold-to-run.
            Assert.False(playbacks.IsHTR)
            console.Send("17,0;")
            Assert.True(WaitFor(Function() controls.EStopStatus = ShowstopperNode.ShowstopperNodeStatus.Clear))
            console.Send("6,0;")
            ' The deadman is sent only after the e-stop is clear; the test expects it to set
            ' hold-to-run and its release to clear it.
            Assert.True(WaitFor(Function() playbacks.IsHTR))
            console.Send("7,0;")
            Assert.True(WaitFor(Function() Not playbacks.IsHTR))
            console.Send("8,0;")
            ' The next-cue message moves both the manager's current cue and the playback's loaded
            ' cue to the second cue.
            Assert.True(WaitFor(Function() playbacks.CurrentCue Is second AndAlso pb.LoadedCue Is second))
        Finally
            ' Disconnecting in Finally ends the link even when an assertion fails, so it does not
            ' carry into the next test in the shared show.
            controls.DisconnectFromHardware()
        End Try
    End Sub

    ''' <summary>
    ''' A jog panel whose selection, and so its jog manager, can change while a jog is held.
    ''' </summary>
    Private Class JogPanel
        Implements IJogManagerProvider

        ''' <summary>
        ''' Replaced by SelectJogManager, which tells listeners through PropertyChanged.
        ''' </summary>
        Private _jogManager As IJogManager

        Public Sub New(jogManager As IJogManager)
            _jogManager = jogManager
        End Sub

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public ReadOnly Property JogManager As IJogManager Implements IJogManagerProvider.JogManager
            Get
                Return _jogManager
            End Get
        End Property

        Public Sub SelectJogManager(jogManager As IJogManager)
            _jogManager = jogManager
            ' Raised with the property's name so a listener can read JogManager again.
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("JogManager"))
        End Sub
    End Class

    Private Shared Function JogSelection(ParamArray hands As Stagehand()) As IdentityStagehandList
        Return New IdentityStagehandList(hands, Show.Instance.Stagehands)
    End Function

    ''' <summary>
    ''' A selection changed while the console's jog button is held is taken once the button is let go.
    ''' </summary>
    <Fact>
    Public Sub TheJogModuleTakesASelectionMadeDuringAJogWhenTheJogEnds()
        Dim first = NewIdleMotor(), second = NewIdleMotor()
        first.Name = "Stage Left"
        second.Name = "Stage Right"
        Dim panel As New JogPanel(New MotorsJogManager(JogSelection(first)))
        Dim jog As New JogModule(panel)
        ' The button goes down while the first selection is current, so the jog is held on the
        ' first motor.
        jog.JogButtonDown()
        panel.SelectJogManager(New MotorsJogManager(JogSelection(second)))
        ' Mid-jog, the module still reports the motor it started with.
        Assert.Equal(first.Name, jog.JogStatus.JoggingName)
        jog.JogButtonUp()
        ' Letting go makes the module take the second selection.
        Assert.Equal(second.Name, jog.JogStatus.JoggingName)
    End Sub

    ''' <summary>
    ''' A step that one motor of a multi-jog cannot take past its limit is taken by none of them.
    ''' </summary>
    <Fact>
    Public Sub AMultiJogStepStopsAtTheLimitOfAnyOfItsMotors()
        Dim free = NewIdleMotor(), nearLimit = NewIdleMotor()
        ' Half a unit of travel is left before nearLimit's forward limit.
        nearLimit.Position.MaxForward = nearLimit.Position.Value + 0.5
        Dim jog As New MotorsJogManager(JogSelection(free, nearLimit))
        jog.PrepJog()
        ' The test expects this step to pass nearLimit's limit; neither motor may take it, so both
        ' increments stay 0.
        jog.IncrementJogPosition(1, 0)
        Assert.Equal(0.0, free.IncrementalJogIncrementAmount)
        Assert.Equal(0.0, nearLimit.IncrementalJogIncrementAmount)
        Assert.Equal("0.00", jog.IncrementAmount)
        ' EndJog closes the jog opened by PrepJog.
        jog.EndJog()
    End Sub

    ''' <summary>
    ''' An e-stop node that was reported engaged shows Unknown once it is reset.
    ''' </summary>
    <Fact>
    Public Sub AResetEStopNodeNoLongerShowsEngaged()
        Dim node As New ShowstopperNode(3)
        node.Status = ShowstopperNode.ShowstopperNodeStatus.Engaged
        node.Status = ShowstopperNode.ShowstopperNodeStatus.Engaged
        Assert.True(node.IsFaulted)
        node.Reset()
        ' Reset puts the node back to Unknown, not to Clear.
        Assert.Equal(ShowstopperNode.ShowstopperNodeStatus.Unknown, node.Status)
    End Sub

    ''' <summary>
    ''' The go button on playback 1's port runs the playback's loaded cue and the motor moves.
    ''' </summary>
    <Fact>
    Public Sub ConsoleGoButtonRunsThePlaybacksLoadedCue()
        Dim playbacks = Show.Instance.PlaybackManager
        Dim pb = playbacks.AddPlayback()
        Dim m = NewIdleMotor()
        Dim cue As New Cue(1)
        Show.Instance.Cues.Add(cue)
        Dim seq = DirectCast(cue.AddNewPlaybackGoTrigger(pb).Executee, Sequence)
        ' The cue's only movement drives the motor toward 50000, far enough that crossing 100
        ' below shows it moving.
        seq.AddNewSequenceStep().AddNewMotorMovement(m).Position = New Spikes.Spike(50000)
        playbacks.LoadCue(cue)
        ' The go port is named COM100 so the provider's lookup by name does not confuse it with
        ' the console on COM104.
        Dim console As New ConsoleOnSerialPort(), goPort As New ConsoleOnSerialPort With {.Name = "COM100"}
        ' The go port is the first playback port, so it gets id 1 and serves playback 1.
        Dim controls = ConnectConsole(console, goPort)
        Try
            Assert.True(WaitFor(Function() pb.ConnectionStatus = ConnectionState.Connected))
            ' The go port announces itself with a heartbeat for component 1.
            goPort.Send("15,1,0;")
            Assert.True(WaitFor(Function() goPort.HandshakeDone AndAlso pb.PlaybackHardware.IsConnected), "no playback handshake")
            ' Sent only after the playback handshake; the go button for playback 1 runs its loaded
            ' cue.
            goPort.Send("4,1;")
            ' Passing 100 is enough to show the move started; the test does not wait for it to
            ' arrive.
            Assert.True(WaitFor(Function() m.Position.Value > 100), $"cue {cue.Status}, motor {m.State} at {m.Position.Value}")
        Finally
            controls.DisconnectFromHardware()
            ' Playbacks connected through the shared provider are disconnected as well.
            playbacks.DisconnectPlaybacks()
        End Try
    End Sub

    <Fact>
    Public Sub ASilentConsoleTimesTheWatchdogOut()
        Dim console As New ConsoleOnSerialPort()
        Dim controls = ConnectConsole(console)
        Dim lost As Boolean
        AddHandler controls.HardwareConnectionLost, Sub() lost = True
        Try
            ' For 3.5 seconds the console answers every heartbeat, so no loss may be reported.
            Threading.Thread.Sleep(3500)
            Assert.False(lost, "timed out while the console answered")
            ' Clearing Alive stops the heartbeat replies; the watchdog must then report the link
            ' lost.
            console.Alive = False
            Assert.True(WaitFor(Function() lost, 10), "no timeout")
            ' Once the link is lost, the e-stop state is no longer known.
            Assert.Equal(ShowstopperNode.ShowstopperNodeStatus.Unknown, controls.EStopStatus)
        Finally
            controls.DisconnectFromHardware()
        End Try
    End Sub

    ''' <summary>
    ''' Moving a console component to another serial port marks the mapping for saving.
    ''' </summary>
    <Fact>
    Public Sub ChangedConsolePortIsMarkedForSaving()
        Dim provider As New SerialConnectionProvider()
        ' A new provider starts clean; changing a mapping makes it dirty.
        Assert.False(provider.IsDirty)
        provider.AddMapping(0, "COM105")
        Assert.Equal("COM105", provider.GetAddressForComponent(0))
        Assert.True(provider.IsDirty)
    End Sub

    <Fact>
    Public Sub AConsoleTimeoutReleasesAHeldJog()
        Dim console As New ConsoleOnSerialPort()
        Dim controls = ConnectConsole(console)
        Dim released, lost As Boolean
        ' Collects the release, which is reported with isDown False.
        AddHandler controls.OnJogStatusChange, Sub(isDown) If Not isDown Then released = True
        AddHandler controls.HardwareConnectionLost, Sub() lost = True
        Try
            console.Send("10,0;")
            ' The jog button is held from the console before it goes silent.
            Assert.True(WaitFor(Function() controls.IsJogBtnDown))
            console.Alive = False
            Assert.True(WaitFor(Function() lost, 10), "no timeout")
            ' After the loss the button reads as up and a release was raised, though the console
            ' never sent one.
            Assert.False(controls.IsJogBtnDown)
            Assert.True(released)
        Finally
            controls.DisconnectFromHardware()
        End Try
    End Sub

    <Fact>
    Public Sub AnUnreadableJogSpeedIsDropped()
        Dim controls As New ConsoleControlsManager(New JogModule())
        ' Record.Exception returns Nothing when the call throws nothing, so the unreadable speed
        ' must be ignored rather than raise; the manager is never connected.
        Assert.Null(Record.Exception(Sub() controls.HandleMessage(controls.ConsoleConnection, "12,0,fast")))
    End Sub

    <Fact>
    Public Sub TheConsoleJogsWithTheJogModuleItIsGiven()
        Dim first As New JogModule(), second As New JogModule()
        Dim controls As New ConsoleControlsManager(first)
        ' Reassigning JogModule moves the manager's handler registration from the first module to
        ' the second.
        controls.JogModule = second
        Assert.Same(second, controls.JogModule)
        Assert.Contains(controls, second.JogHandlers)
        Assert.DoesNotContain(controls, first.JogHandlers)
    End Sub

    <Fact>
    Public Sub ShowstopperDeadmanOverTcpAndItsWatchdog()
        Dim net = Show.Instance.ShowstopperNet
        Dim playbacks = Show.Instance.PlaybackManager
        ' The test listens on loopback at the port the showstopper net will dial.
        Dim server As New TcpListener(IPAddress.Loopback, net.Connection.Port)
        server.Start()
        Try
            net.Connection.Address = "127.0.0.1"
            net.Connect()
            ' The net dials out; Pending shows its connection arrived before it is accepted.
            Assert.True(WaitFor(Function() server.Pending(), 5), "no connection")
            Using client = server.AcceptTcpClient()
                Dim stream = client.GetStream()
                ' Reads give up after 3 seconds instead of hanging the test.
                stream.ReadTimeout = 3000
                ' Writes a request and reads the reply a byte at a time up to ";" or the end of
                ' the stream, leaving out the ";".
                Dim ask = Function(request As String) As String
                              Dim bytes = Text.Encoding.ASCII.GetBytes(request)
                              stream.Write(bytes, 0, bytes.Length)
                              Dim reply As New Text.StringBuilder
                              Do
                                  Dim b = stream.ReadByte()
                                  If b < 0 OrElse b = AscW(";"c) Then Exit Do
                                  reply.Append(ChrW(b))
                              Loop
                              Return reply.ToString()
                          End Function
                ' The test expects a "10" request to be echoed back and to set hold-to-run.
                Assert.Equal("10", ask("10;"))
                Assert.True(playbacks.IsHTR)
                ' The replies to 5 and 99 are checked as exact strings.
                Assert.Equal("5,SIMULATOR, , ,", ask("5;"))
                Assert.Equal("99,-1", ask("99;"))
                ' After the last request the test sends nothing, so the watchdog must time out and
                ' clear hold-to-run.
                Assert.True(WaitFor(Function() Not playbacks.IsHTR, 5), "no watchdog timeout")
            End Using
        Finally
            ' Stopping the listener in Finally frees the port for other tests.
            server.Stop()
        End Try
    End Sub
#End Region

#Region "Outputs to show-control receivers"
    ''' <summary>
    ''' A receiver on 127.0.0.1: the controller's connection is pointed at it and started, and the
    ''' output for the motor is switched on. Returns the first datagram that passes the filter.
    ''' </summary>
    Private Shared Function ReceiveFromOutput(controller As UDPShowControl.UDPShowControlController, m As Motor, accept As Func(Of Byte(), Boolean)) As Byte()
        Using receiver As New UdpClient()
            ' ReuseAddress is set before Bind, where it takes effect.
            receiver.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            ' Port 0 lets the system pick a free port, which is read back below.
            receiver.Client.Bind(New IPEndPoint(IPAddress.Loopback, 0))
            ' Each Receive throws after 5 seconds of silence, so a dead output fails the test
            ' instead of hanging it.
            receiver.Client.ReceiveTimeout = 5000
            controller.Connection.RemoteAddress = IPAddress.Loopback
            controller.Connection.Port = DirectCast(receiver.Client.LocalEndPoint, IPEndPoint).Port
            ' Exactly one output must belong to the motor, or Single throws; activating it makes
            ' the controller send that motor's data.
            controller.Outputs.OfType(Of ShowControlOutput.BaseStagehandCommunicationOutput)().Single(Function(o) o.Stagehand Is m).IsActive = True
            controller.Connection.StartSendingMessages()
            Try
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                ' Packets the filter rejects are skipped for up to 10 seconds; after that Nothing
                ' is returned.
                Dim deadline = DateTime.Now.AddSeconds(10)
                While DateTime.Now < deadline
                    Dim packet = receiver.Receive(remote)
                    If accept(packet) Then Return packet
                End While
                Return Nothing
            Finally
                ' Sending stops in Finally, so the next call on the same controller starts afresh.
                controller.Connection.StopSendingMessages()
            End Try
        End Using
    End Function

    <Fact>
    Public Sub OscWatchoutAndPsnOutputsSendAMovingMotorToTheirReceivers()
        Dim m = Show.Instance.Stagehands.AddNewMotor()
        ' A wide forward limit lets the motor travel toward 50000.
        m.Position.MaxForward = 100000
        Assert.True(WaitFor(Function() m.IsIdle))
        m.MoveToPosition(50000)
        ' The motor is already moving and past 100 before any receiver listens, so each output
        ' should report a value above 100.
        Assert.True(WaitFor(Function() m.Position.Value > 100))

        ' The first OSC datagram is taken as it is.
        Dim osc = ReceiveFromOutput(Show.Instance.OSCController, m, Function(p) True)
        Dim message As New OpenSoundControl.Message(osc, DateTime.Now)
        Assert.Equal("/cue/2/translation/x/live", message.AddressString)
        Assert.True(message.Arguments(0).Data > 100.0F, $"OSC position {message.Arguments(0).Data}")

        ' With the transition rate on, each line carries the motor name, a decimal position and an
        ' integer rate, ending in CRLF.
        Show.Instance.WatchoutController.IncludeTransitionRate = True
        Dim watchout = Text.Encoding.ASCII.GetString(ReceiveFromOutput(Show.Instance.WatchoutController, m, Function(p) True))
        Assert.Matches($"^setInput ""{m.Name}"" [0-9.]+ [0-9]+\r\n$", watchout)
        ' The third space-separated field is the position; this holds while the motor's name has
        ' no spaces.
        Assert.True(Double.Parse(watchout.Split(" "c)(2)) > 100, watchout)

        ' The data packet (id 0x6755): packet header, tracker list, tracker 0, its position vector.
        Dim psn = ReceiveFromOutput(Show.Instance.PSNController, m, Function(p) BitConverter.ToUInt16(p, 0) = &H6755US)
        ' The length word sets the top bit over the packet length less 4, e.g. a 60-byte packet
        ' gives &H8038.
        Assert.Equal(&H8000 Or (psn.Length - 4), CInt(BitConverter.ToUInt16(psn, 2)))
        Assert.Equal(12, BitConverter.ToUInt16(psn, 30))
        Assert.Equal(0US, BitConverter.ToUInt16(psn, 24))
        Assert.True(BitConverter.ToSingle(psn, 32) > 100.0F, $"PSN position {BitConverter.ToSingle(psn, 32)}")
        ' The other packet id is matched next; its text ends with the motor's name.
        Dim info = ReceiveFromOutput(Show.Instance.PSNController, m, Function(p) BitConverter.ToUInt16(p, 0) = &H6756US)
        Assert.EndsWith(m.Name, Text.Encoding.ASCII.GetString(info))
    End Sub
#End Region

#Region "Messengers"
    ''' <summary>
    ''' A cue's UDP and OSC messenger movements send the messages set in them to the messengers'
    ''' receivers on 127.0.0.1.
    ''' </summary>
    <Fact>
    Public Sub MessengerMovementsSendTheirMessagesToTheirReceivers()
        ' Both receivers bind to loopback port 0 and their ports are read back, so each messenger
        ' is aimed at a live socket.
        Using udpReceiver As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)), oscReceiver As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            udpReceiver.Client.ReceiveTimeout = 5000
            oscReceiver.Client.ReceiveTimeout = 5000
            Dim udp = Show.Instance.Stagehands.AddNewMessenger()
            udp.Connection.Address = "127.0.0.1"
            DirectCast(udp.Connection, ConnectionUDP).Port = DirectCast(udpReceiver.Client.LocalEndPoint, IPEndPoint).Port
            Dim osc = Show.Instance.Stagehands.AddNewOSCStagehand()
            osc.Connection.Address = "127.0.0.1"
            DirectCast(osc.Connection, OSCStagehandConnection).Port = DirectCast(oscReceiver.Client.LocalEndPoint, IPEndPoint).Port
            Dim pb = Show.Instance.PlaybackManager.AddPlayback()
            Dim cue As New Cue(1)
            Show.Instance.Cues.Add(cue)
            Dim stp = DirectCast(cue.AddNewPlaybackGoTrigger(pb).Executee, Sequence).AddNewSequenceStep()
            ' The UDP messenger sends its message as plain ASCII text.
            DirectCast(stp.AddNewMessengerMovement(udp).Position, MessengerSpike).Message = "GO 12"
            ' The OSC text is an address and, after the comma, a float argument.
            DirectCast(stp.AddNewOSCMovement(osc).Position, OSCMessageSpike).MessageString = "/cue/12/go,1.5"
            Show.Instance.PlaybackManager.LoadCue(cue)
            pb.Go()

            Dim remote As New IPEndPoint(IPAddress.Any, 0)
            Assert.Equal("GO 12", Text.Encoding.ASCII.GetString(udpReceiver.Receive(remote)))
            Dim message As New OpenSoundControl.Message(oscReceiver.Receive(remote), DateTime.Now)
            Assert.Equal("/cue/12/go", message.AddressString)
            ' "1.5" in the text comes back as a float argument.
            Assert.Equal(1.5F, message.Arguments(0).Data)
        End Using
    End Sub
#End Region

#Region "OSC input trigger"
    ''' <summary>
    ''' A sender on 127.0.0.1 sets the move of playback 2's first step (a cue with two playbacks
    ''' numbers each playback's steps from 1) and then runs the cue on playback 1; each message is
    ''' answered on the sender's address.
    ''' </summary>
    <Fact>
    Public Sub OscInputTriggerSetsTheAddressedMoveAndRunsTheCue()
        Dim playbacks = Show.Instance.PlaybackManager
        Dim pb1 = playbacks.AddPlayback(), pb2 = playbacks.AddPlayback()
        Dim m = NewIdleMotor()
        m.Name = "Stage Left"
        ' pb1's move goes to 2000; pb2's step moves the same motor to 5, the value the OSC message
        ' will replace.
        Dim cue = AddMoveCue(pb1, m, 2000)
        Dim otherMove = AddMove(DirectCast(cue.AddNewPlaybackGoTrigger(pb2).Executee, Sequence).AddNewSequenceStep(), m, 5)
        Dim trigger = Show.Instance.OSCTrigger
        Using replies As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)), sender As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            replies.Client.ReceiveTimeout = 5000
            ' Replies go to this socket's port.
            DirectCast(trigger.ResponseConnection, OSCStagehandConnection).Port = DirectCast(replies.Client.LocalEndPoint, IPEndPoint).Port
            ' Binding and releasing a socket finds a free port for the trigger to listen on.
            Using free As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                trigger.TriggerConnection.Port = DirectCast(free.Client.LocalEndPoint, IPEndPoint).Port
            End Using
            trigger.TriggerConnection.Connect()
            Try
                ' Sends an encoded message to the trigger and returns the first argument of the
                ' next "/spikemark/reply" message, skipping any other messages that arrive first.
                Dim ask = Function(message As OpenSoundControl.Message) As String
                              Dim bytes = message.EncodeMessage()
                              sender.Send(bytes, bytes.Length, "127.0.0.1", trigger.TriggerConnection.Port)
                              Dim remote As New IPEndPoint(IPAddress.Any, 0)
                              Dim reply As New OpenSoundControl.Message(replies.Receive(remote), DateTime.Now)
                              Do While reply.AddressString <> "/spikemark/reply"
                                  reply = New OpenSoundControl.Message(replies.Receive(remote), DateTime.Now)
                              Loop
                              Return reply.Arguments(0).Data.ToString()
                          End Function
                ' Addresses pb2's step 1; the address names the motor "Stage_Left" for the motor
                ' named "Stage Left".
                Dim setPosition As New OpenSoundControl.Message($"/cue/{cue.CueNumber}/playback/{pb2.Number}/step/1/motor/Stage_Left/position")
                setPosition.AddFloatArgument(42.0F)
                Assert.Contains("""Success"":true", ask(setPosition))
                Assert.Equal(42.0, otherMove.Position.Value)
                ' The cue's other motor move, pb1's, keeps its 2000.
                Assert.Equal(2000.0, cue.GetChildrenOfType(Of Movements.MotorMovement)().Single(Function(mv) mv IsNot otherMove).Position.Value)

                ' The go message runs the cue on pb1.
                Assert.Contains("""Success"":true", ask(New OpenSoundControl.Message($"/cue/{cue.CueNumber}/playback/{pb1.Number}/go")))
                Assert.True(WaitFor(Function() m.Position.Value > 100), $"motor at {m.Position.Value}")
            Finally
                ' Disconnecting in Finally frees the trigger's port.
                trigger.TriggerConnection.Disconnect()
            End Try
        End Using
    End Sub
#End Region

#Region "OSC and UDP wire"
    ''' <summary>
    ''' A blob goes out as OSC 1.0 lays it out (big-endian size, data, nulls to a multiple of 4), and
    ''' a message read back from those bytes keeps the blob and the argument after it.
    ''' </summary>
    <Fact>
    Public Sub OscBlobIsSentBigEndianAndReadBackWithTheArgumentAfterIt()
        Dim message As New OpenSoundControl.Message("/a")
        message.AddBlobArgument(New Byte() {1, 2, 3})
        message.AddIntArgument(7)
        Dim bytes = message.EncodeMessage()
        ' Laid out in fours: "/a" plus two nulls, ",bi" plus one null, the size 3 as 00 00 00 03,
        ' the data 1 2 3 padded by one null, then 7 as a big-endian int: 20 bytes.
        Assert.Equal(New Byte() {AscW("/"c), AscW("a"c), 0, 0, AscW(","c), AscW("b"c), AscW("i"c), 0,
                                 0, 0, 0, 3, 1, 2, 3, 0, 0, 0, 0, 7}, bytes)

        Dim read As New OpenSoundControl.Message(bytes, DateTime.Now)
        ' Finding both arguments shows the reader skipped the blob's padding correctly.
        Assert.Equal(2, read.NumberOfArguments)
        Assert.Equal(New Byte() {1, 2, 3}, DirectCast(read.Arguments(0).Data, Byte()))
        Assert.Equal(7, read.Arguments(1).Data)
    End Sub

    ''' <summary>
    ''' A message typed as text, as an OSC messenger movement holds it, reads "1.5" as 1.5 on a
    ''' machine whose culture writes decimals with a comma.
    ''' </summary>
    <Fact>
    Public Sub OscMessageTextReadsAFloatTheSameInACommaDecimalCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes 1.5 as "1,5", so a culture-bound parse would misread "1.5".
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim message As New OpenSoundControl.Message()
            message.ParseString("/cue/12/go,1.5")
            Assert.Equal(1.5F, message.Arguments(0).Data)
        Finally
            ' The thread's culture is put back even when the test fails, since later tests can run
            ' on this thread.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>
    ''' A handler that fails on one datagram does not stop the OSC listener: the next datagram is
    ''' still received.
    ''' </summary>
    <Fact>
    Public Sub OscListenerGoesOnAfterAHandlerFails()
        Dim connection As OpenSoundControl.ReceiveConnection
        ' Binding and releasing a socket finds a free port for the listener.
        Using free As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            connection = New OpenSoundControl.ReceiveConnection(DirectCast(free.Client.LocalEndPoint, IPEndPoint).Port)
        End Using
        Dim received As New ConcurrentQueue(Of String)
        AddHandler connection.OSCMessageReceived,
            Sub(bytes, senderIp)
                received.Enqueue(Text.Encoding.ASCII.GetString(bytes))
                ' Only the first datagram's handler throws.
                If received.Count = 1 Then Throw New InvalidOperationException("handler failed")
            End Sub
        connection.Connect()
        Try
            Using sender As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                For Each datagram In {"first", "second"}
                    Dim bytes = Text.Encoding.ASCII.GetBytes(datagram)
                    sender.Send(bytes, bytes.Length, "127.0.0.1", connection.Port)
                    ' Each datagram is awaited before the next is sent, so the second goes out
                    ' after the handler has already failed.
                    Assert.True(WaitFor(Function() received.Contains(datagram), 5), $"{datagram} not received")
                Next
            End Using
        Finally
            connection.Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' An output stopped and at once started again keeps sending, while a display of its output
    ''' rate takes its time to show the rate going to 0: the stopped pump does not close the new
    ''' connection.
    ''' </summary>
    <Fact>
    Public Sub ShowControlOutputStoppedAndStartedAgainKeepsSending()
        Using receiver As New UdpClient()
            ' ReuseAddress is set before Bind, where it takes effect.
            receiver.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            receiver.Client.Bind(New IPEndPoint(IPAddress.Loopback, 0))
            receiver.Client.ReceiveTimeout = 5000
            Dim connection As New UDPShowControl.UDPShowControlConnection("127.0.0.1", DirectCast(receiver.Client.LocalEndPoint, IPEndPoint).Port)
            Dim remote As New IPEndPoint(IPAddress.Any, 0)
            connection.StartSendingMessages()
            Try
                For Each message In {"GO 1", "GO 2"}
                    ' Leaves a short gap before each message.
                    Threading.Thread.Sleep(50)
                    connection.AddOutputMessageToQueue(message)
                    Assert.Equal(message, Text.Encoding.ASCII.GetString(receiver.Receive(remote)))
                Next
                ' After traffic the reported rate must be above 0, so a later fall to 0 raises a
                ' change.
                Assert.True(WaitFor(Function() connection.OutputRate > 0, 5))
                AddHandler connection.PropertyChanged,
                    Sub(sender, e)
                        ' When the rate is reported falling to 0, the handler holds that thread
                        ' for 500 ms, keeping the stopped pump busy while the restart happens.
                        If e.PropertyName = "OutputRate" AndAlso connection.OutputRate = 0 Then Threading.Thread.Sleep(500)
                    End Sub

                ' Stop and then start at once: the new pump starts while the old one may still be
                ' finishing.
                connection.StopSendingMessages()
                connection.StartSendingMessages()
                ' One second lets the old pump finish its delayed work.
                Threading.Thread.Sleep(1000)
                ' The connection must still be sending once the old pump is done.
                Assert.True(connection.IsSending, "stopped by the old pump")
                connection.AddOutputMessageToQueue("GO 5")
                ' A message queued after the restart still reaches the receiver.
                Assert.Equal("GO 5", Text.Encoding.ASCII.GetString(receiver.Receive(remote)))
            Finally
                ' Stops sending even when an assertion fails.
                connection.StopSendingMessages()
            End Try
        End Using
    End Sub
#End Region

End Class
