Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp
Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWeb

''' <summary>
''' The pendant web server, started as the program starts it, with the test playing the pendant on
''' 127.0.0.1: HTTP through WebClient, websockets through WebSocketSharp's client.
''' </summary>
<Collection("Show")>
Public Class WebServerTests
    Inherits ShowTestBase

    ''' <summary>
    ''' A free loopback port found in the constructor; the server's public port and every URL and
    ''' websocket address below use it.
    ''' </summary>
    Private ReadOnly _port As Integer
    Private ReadOnly _motor As Motor
    ''' <summary>
    ''' Every socket opened through Connect, so Dispose can close them before the server stops.
    ''' </summary>
    Private ReadOnly _sockets As New List(Of WebSocket)

    ''' <summary>
    ''' The show is filled before the server starts: a named motor, a group holding one more motor,
    ''' and an Fx with a named output, which the index page must list.
    ''' </summary>
    Public Sub New()
        _motor = Show.Instance.Stagehands.AddNewMotor()
        _motor.Name = "Deck winch"
        ' Far-apart soft limits keep jogging and spike moves clear of the limits.
        _motor.Position.MaxForward = 10000000
        _motor.Position.MinReverse = -10000000
        Dim group = Show.Instance.Stagehands.AddNewMotorGroup(False)
        group.Name = "Fly group"
        group.AddMotorFromShowToGroup(Show.Instance.Stagehands.AddNewMotor())
        Show.Instance.Stagehands.AddNewFx().Output1Name = "Haze"
        ' Tests select and jog this motor, so it must be idle first.
        Assert.True(WaitFor(Function() _motor.IsIdle), $"state {_motor.State.StateName}")

        ' Port 0 lets the system choose a free port; the listener is stopped at once so the server
        ' can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        _port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        StartServer()
    End Sub

    ''' <summary>
    ''' WebServer.Instance and its pendant outlive each test, so the sockets, watchdog timer, server
    ''' and the pendant's selections are put back before the base class clears the show.
    ''' </summary>
    Public Overrides Sub Dispose()
        For Each s In _sockets
            s.Close()
        Next
        WebServer.Instance.Pendant.Watchdog.StopTimer()
        ' Some tests stop the server themselves, so it is stopped here only while the pendant
        ' still reports it enabled.
        If WebServer.Instance.Pendant.Enabled Then WebServer.Instance.StopServer()
        WebServer.Instance.Pendant.SelectedStageHand = "0"
        WebServer.Instance.Pendant.SelectedSpike = "0"
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' As Controls/ControlDevices.xaml.vb does: the show is handed over, then the server starts.
    ''' </summary>
    Private Sub StartServer()
        ' The address, port and show are set before StartServer, in the order the program uses.
        WebServer.Instance.Pendant.PendantIP = "127.0.0.1"
        WebServer.Instance.LocalPort = _port
        WebServer.Instance.WebShow = Show.Instance
        WebServer.Instance.StartServer()
        ' The status is polled because the start may finish after StartServer returns.
        Assert.True(WaitFor(Function() WebServer.Instance.ServerStatus = WebServer.ServerStates.Enabled), "server never enabled")
    End Sub

    Private Function Url(path As String) As String
        Return $"http://127.0.0.1:{_port}{path}"
    End Function

    Private Function PostStagehand(id As Guid) As JObject
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            ' The form field stagehandID carries the Guid; the reply is parsed as the selected
            ' stagehand's JSON.
            Return JObject.Parse(client.UploadString(Url("/stagehand"), "stagehandID=" & id.ToString()))
        End Using
    End Function

    ''' <summary>
    ''' Opens a pendant websocket on the server's public port; every message it receives lands in
    ''' the queue, parsed.
    ''' </summary>
    Private Function Connect(path As String, received As ConcurrentQueue(Of JObject)) As WebSocket
        Dim ws As New WebSocket($"ws://127.0.0.1:{_port}{path}")
        ' The handler runs on WebSocketSharp's receiving thread, so messages go into a
        ' ConcurrentQueue that the test thread reads.
        AddHandler ws.OnMessage, Sub(sender, e) received.Enqueue(JObject.Parse(e.Data))
        ws.Connect()
        ' WebSocketSharp's Connect blocks until the handshake ends, so the state is Open right
        ' after it only if the connection succeeded.
        Assert.Equal(WebSocketState.Open, ws.ReadyState)
        _sockets.Add(ws)
        Return ws
    End Function

    Private Shared Sub Send(ws As WebSocket, action As String, Optional id As String = Nothing, Optional value As Double = 0)
        ' The anonymous type gives the JSON keys Action, Id and DoubleValue; Id is null when none
        ' is passed.
        ws.Send(JsonConvert.SerializeObject(New With {.Action = action, .Id = id, .DoubleValue = value}))
    End Sub

    ''' <summary>
    ''' Holds the pendant's hold-to-run: sends HtrPing (and the given action) every 100 ms until
    ''' the condition holds or 15 s pass.
    ''' </summary>
    Private Shared Function HoldWhile(motion As WebSocket, condition As Func(Of Boolean), Optional action As Action = Nothing) As Boolean
        ' Each poll sends the ping and the optional action, then sleeps 80 ms; with WaitFor's own
        ' 20 ms sleep, a round takes about 100 ms.
        Return WaitFor(Function()
                           Send(motion, "HtrPing")
                           If action IsNot Nothing Then action()
                           Threading.Thread.Sleep(80)
                           Return condition()
                       End Function)
    End Function

    Private Shared Function Has(received As ConcurrentQueue(Of JObject), action As String, Optional match As Func(Of JObject, Boolean) = Nothing) As Boolean
        ' Scans every message received so far; match narrows the hit to messages whose fields also
        ' agree.
        Return received.Any(Function(m) CStr(m("Action")) = action AndAlso (match Is Nothing OrElse match(m)))
    End Function

    ''' <summary>
    ''' Selects the motor as the pendant does and starts jogging it forward at full paddle.
    ''' </summary>
    Private Sub StartJogging(motion As WebSocket)
        ' The motor is selected over HTTP first, so the motion messages that follow act on the
        ' pendant's selected stagehand.
        PostStagehand(_motor.ID)
        Dim start = _motor.Position.Value
        Send(motion, "AllowMotion")
        Send(motion, "SwitchToManualMode", _motor.ID.ToString())
        ' The jog at paddle 255 is sent again with every ping, and the motor must get 50 units
        ' past its start for the jog to count.
        Assert.True(HoldWhile(motion, Function() _motor.Position.Value > start + 50, Sub() Send(motion, "JogIt", _motor.ID.ToString(), 255)),
                    $"motor did not jog: at {_motor.Position.Value} state {_motor.State.StateName}")
    End Sub

    <Fact>
    Public Sub PendantListsSelectsAndJogsASimulatedMotor()
        Dim page As String
        Using client As New WebClient()
            page = client.DownloadString(Url("/"))
        End Using
        Assert.Contains("Deck winch", page)
        Assert.Contains("Fly group", page)
        Assert.Contains("Haze", page)
        Assert.Contains(_motor.ID.ToString(), page)

        Dim selected = PostStagehand(_motor.ID)
        Assert.Equal(_motor.ID.ToString(), CStr(selected("ID")))
        Assert.Equal("Deck winch", CStr(selected("Name")))
        Using client As New WebClient()
            Dim status = JObject.Parse(client.DownloadString(Url("/stagehand/status")))
            Assert.Equal(_motor.ID.ToString(), CStr(status("SelectedStageHand")))
        End Using

        Dim motorUpdates As New ConcurrentQueue(Of JObject)
        Connect("/Motor", motorUpdates)
        ' Commands and hold-to-run pings go on /Motor/Motion, whose replies this test ignores,
        ' while /Motor is read for position updates.
        Dim motion = Connect("/Motor/Motion", New ConcurrentQueue(Of JObject))
        StartJogging(motion)
        ' An update for this motor's Id with a position above 0 shows the jog reaches /Motor
        ' listeners.
        Assert.True(WaitFor(Function() Has(motorUpdates, "UpdateMotorPosition", Function(m) CStr(m("Id")) = _motor.ID.ToString() AndAlso CDbl(m("Position")) > 0)),
                    "no UpdateMotorPosition on /Motor")
        Send(motion, "StopMotion")
        ' Speed is polled after StopMotion because the motor comes to rest gradually.
        Assert.True(WaitFor(Function() _motor.Speed.Value = 0), $"still moving: state {_motor.State.StateName}")
    End Sub

    <Fact>
    Public Sub SelectSpikeLoadsTheSpikesMoveAndMoveToPositionRunsIt()
        ' The spike sits 1000 units ahead of the motor, so reaching it takes a real move.
        Dim spike As New Spikes.Spike("Mark", _motor.Position.Value + 1000)
        _motor.Spikes.Add(spike)
        PostStagehand(_motor.ID)
        Dim spikeMessages As New ConcurrentQueue(Of JObject)
        Dim spikes = Connect("/Spike", spikeMessages)
        Dim motionMessages As New ConcurrentQueue(Of JObject)
        Dim motion = Connect("/Motor/Motion", motionMessages)

        ' SelectSpike names the motor and spike by id; the server answers SpikeLoaded on /Spike
        ' and loads a move to the spike's value.
        spikes.Send(JsonConvert.SerializeObject(New With {.Action = "SelectSpike", .MotorId = _motor.ID.ToString(), .SpikeId = spike.ID.ToString()}))
        Assert.True(WaitFor(Function() Has(spikeMessages, "SpikeLoaded")), "no SpikeLoaded")
        Assert.True(WaitFor(Function() _motor.State.IsLoaded), $"state {_motor.State.StateName}")
        Assert.Equal(spike.Value, _motor.LoadedMovement.Position.Value)

        Send(motion, "AllowMotion")
        Send(motion, "MoveToPosition", _motor.ID.ToString())
        ' The pings must keep coming while the spike move runs; the wait ends on a "done" status.
        Assert.True(HoldWhile(motion, Function() Has(motionMessages, "MoveToSpikeStatus", Function(m) CStr(m("Status")) = "done")),
                    $"spike move not done: at {_motor.Position.Value} state {_motor.State.StateName}")
        ' A "running" status must also have been sent on the way to "done".
        Assert.True(Has(motionMessages, "MoveToSpikeStatus", Function(m) CStr(m("Status")) = "running"))
        ' Within one unit of the spike counts as arrived.
        Assert.True(Math.Abs(_motor.Position.Value - spike.Value) < 1, $"at {_motor.Position.Value}, spike {spike.Value}")
    End Sub

    <Fact>
    Public Sub UpdateSpikePositionSetsTheNamedMotorsSpikeWithNoStagehandSelected()
        Dim spike As New Spikes.Spike("Mark", _motor.Position.Value + 1000)
        _motor.Spikes.Add(spike)
        Dim spikes = Connect("/Spike", New ConcurrentQueue(Of JObject))

        ' No stagehand is posted first: the message names the motor itself, and the spike must
        ' take that motor's current position.
        spikes.Send(JsonConvert.SerializeObject(New With {.Action = "UpdateSpikePosition", .MotorId = _motor.ID.ToString(), .SpikeId = spike.ID.ToString()}))
        Assert.True(WaitFor(Function() spike.Value = _motor.Position.Value), $"spike {spike.Value}, motor at {_motor.Position.Value}")
    End Sub

    <Fact>
    Public Sub DeactivateAllOnAGroupDeactivatesItsMotorsWithNoStagehandSelected()
        Dim group = Show.Instance.Stagehands.OfType(Of MotorGroup)().Single()
        ' The group's motors must be active before the test, or the deactivation below could not
        ' be seen.
        Assert.True(WaitFor(Function() group.Motors.All(Function(m) m.Active)), "group motors not active")
        Dim groups = Connect("/MotorGroup", New ConcurrentQueue(Of JObject))

        groups.Send(JsonConvert.SerializeObject(New With {.Action = "DeactivateAll", .Id = group.ID.ToString(), .Value = 0}))
        Assert.True(WaitFor(Function() group.Motors.All(Function(m) Not m.Active)), "group motors still active")
    End Sub

    ''' <summary>
    ''' A position the drive cannot take (too many counts) is only logged; the next message on
    ''' the same socket is still handled.
    ''' </summary>
    <Fact>
    Public Sub ResetPositionThatFailsLeavesTheMotorSocketWorking()
        PostStagehand(_motor.ID)
        Dim motors = Connect("/Motor", New ConcurrentQueue(Of JObject))

        ' 1.0E+15 units at the motor's scale is more counts than the drive takes; the ChangeMaxFwd
        ' sent straight after on the same socket must still be applied.
        motors.Send(JsonConvert.SerializeObject(New With {.Action = "ResetPosition", .Id = _motor.ID.ToString(), .Value = 1.0E+15}))
        motors.Send(JsonConvert.SerializeObject(New With {.Action = "ChangeMaxFwd", .Id = _motor.ID.ToString(), .Value = 12345}))
        Assert.True(WaitFor(Function() _motor.Position.MaxForward = 12345), $"MaxForward {_motor.Position.MaxForward}")
    End Sub

    <Fact>
    Public Sub WithoutHtrPingTheWatchdogStopsMotion()
        Dim motion = Connect("/Motor/Motion", New ConcurrentQueue(Of JObject))
        ' StartJogging returns with no further pings sent.
        StartJogging(motion)

        ' With the pings stopped, the watchdog must withdraw motion permission and bring the motor
        ' to rest.
        Assert.True(WaitFor(Function() Not WebServer.Instance.Pendant.MotionAllowed AndAlso _motor.IsIdle AndAlso _motor.Speed.Value = 0),
                    $"still moving: state {_motor.State.StateName} speed {_motor.Speed.Value}")
        Dim stoppedAt = _motor.Position.Value
        ' Without a new AllowMotion the jog must be ignored, so the position must not change over
        ' 500 ms.
        Send(motion, "JogIt", _motor.ID.ToString(), 255)
        Threading.Thread.Sleep(500)
        Assert.Equal(stoppedAt, _motor.Position.Value)
    End Sub

    ''' <summary>
    ''' The websocket backend takes connections on loopback only, so another address of this
    ''' machine cannot pass by the proxy and its whitelist.
    ''' </summary>
    <Fact>
    Public Sub TheWebsocketBackendRefusesConnectionsFromOutsideLoopback()
        ' The first IPv4 address of any interface that is not loopback.
        Dim outside = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().
            SelectMany(Function(n) n.GetIPProperties().UnicastAddresses).Select(Function(u) u.Address).
            FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(a))
        Assert.NotNull(outside)
        Using client As New TcpClient()
            ' Port 8082 must refuse a connection addressed to that non-loopback address.
            Assert.Throws(Of SocketException)(Sub() client.Connect(outside, 8082))
        End Using
        ' A pendant websocket through the public port still opens.
        Connect("/Motor", New ConcurrentQueue(Of JObject))
    End Sub

    <Fact>
    Public Sub StopServerClosesThePortsAndANewStartServesAgain()
        Connect("/Motor", New ConcurrentQueue(Of JObject))
        WebServer.Instance.StopServer()

        Assert.Equal(WebServer.ServerStates.Disabled, WebServer.Instance.ServerStatus)
        ' Once stopped, the public port and the ports 8081 and 8082 must all refuse connections.
        For Each port In {_port, 8081, 8082}
            Using client As New TcpClient()
                Assert.Throws(Of SocketException)(Sub() client.Connect(IPAddress.Loopback, port))
            End Using
        Next

        StartServer()
        Assert.Equal(_motor.ID.ToString(), CStr(PostStagehand(_motor.ID)("ID")))
        Dim updates As New ConcurrentQueue(Of JObject)
        Connect("/Motor", updates)
        _motor.Name = "Renamed"
        Assert.True(WaitFor(Function() Has(updates, "UpdateMotorName")), "no UpdateMotorName")
        ' The extra 300 ms leaves time for any duplicate to arrive; exactly one UpdateMotorName
        ' shows the restart did not leave a second listener sending the same rename.
        Threading.Thread.Sleep(300)
        Assert.Single(updates.Where(Function(m) CStr(m("Action")) = "UpdateMotorName"))
    End Sub

    <Fact>
    Public Sub RemovingAMotorFromTheShowRemovesItsSpikesFromTheClients()
        Dim spike As New Spikes.Spike("Mark", 100)
        _motor.Spikes.Add(spike)
        Dim updates As New ConcurrentQueue(Of JObject)
        Connect("/Spike", updates)

        Show.Instance.Stagehands.Remove(_motor)
        ' After removal, a change to the spike's value must not reach /Spike clients as
        ' UpdateSpikeValue.
        spike.Value = 200
        Assert.True(WaitFor(Function() Has(updates, "RemoveSpike", Function(m) CStr(m("Id")) = spike.ID.ToString())), "no RemoveSpike")
        Threading.Thread.Sleep(300)
        Assert.False(Has(updates, "UpdateSpikeValue"), "the removed spike still updates")
    End Sub

    <Fact>
    Public Sub AMotorMovedIntoAGroupAndBackSendsEachNameChangeOnce()
        Dim group = Show.Instance.Stagehands.OfType(Of MotorGroup)().Single()
        Dim updates As New ConcurrentQueue(Of JObject)
        Connect("/Motor", updates)

        ' The motor goes into the group and back to the show; exactly one "Alone" message shows
        ' the move back did not double its name updates.
        group.AddMotorFromShowToGroup(_motor)
        _motor.Name = "Grouped"
        Assert.True(WaitFor(Function() Has(updates, "UpdateMotorName", Function(m) CStr(m("Name")) = "Grouped")), "no name update in the group")
        group.MoveMotorToShow(_motor)
        _motor.Name = "Alone"
        Assert.True(WaitFor(Function() Has(updates, "UpdateMotorName", Function(m) CStr(m("Name")) = "Alone")), "no name update back in the show")
        Threading.Thread.Sleep(300)
        Assert.Single(updates.Where(Function(m) CStr(m("Name")) = "Alone"))
    End Sub

    <Fact>
    Public Sub AStartWhosePortIsTakenLeavesTheServerDisabledAndALaterStartServes()
        WebServer.Instance.StopServer()
        ' With the server stopped, the test binds its port itself so the next start cannot.
        Dim blocker As New TcpListener(IPAddress.Loopback, _port)
        blocker.Start()
        WebServer.Instance.StartServer()
        ' IsStarting turning false means the start attempt has ended, whether or not it succeeded.
        Assert.True(WaitFor(Function() Not WebServer.Instance.IsStarting), "still starting")
        Assert.Equal(WebServer.ServerStates.Disabled, WebServer.Instance.ServerStatus)
        blocker.Stop()

        ' Once the port is free again, a normal start must serve requests.
        StartServer()
        Assert.Equal(_motor.ID.ToString(), CStr(PostStagehand(_motor.ID)("ID")))
    End Sub

    ''' <summary>
    ''' An Fx output picked through the index page's Fx form (its id followed by the output number)
    ''' stays the pendant's selection, so the pendant's disconnect on /Motor disconnects that Fx.
    ''' </summary>
    <Fact>
    Public Sub DisconnectOnThePendantDisconnectsTheSelectedFx()
        Dim fx = Show.Instance.Stagehands.OfType(Of Fx)().Single()
        Assert.True(WaitFor(Function() fx.Connection.Status = ConnectionState.Connected), $"fx {fx.Connection.Status}")
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            ' The form id is the Fx's Guid followed directly by the output number 1, and the reply
            ' names that output, "Haze".
            Dim selected = JObject.Parse(client.UploadString(Url("/fx"), "stagehandID=" & fx.ID.ToString() & "1"))
            Assert.Equal("Haze", CStr(selected("OutputName")))
        End Using

        ' The same Guid-plus-output id goes with DisconnectFromMotor on /Motor.
        Send(Connect("/Motor", New ConcurrentQueue(Of JObject)), "DisconnectFromMotor", fx.ID.ToString() & "1")
        Assert.True(WaitFor(Function() fx.Connection.Status = ConnectionState.Disconnected), $"fx {fx.Connection.Status}")
    End Sub

End Class
