Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports Zenletix.SpikemarkCore

''' <summary>
''' Tests in the same xUnit collection never run in parallel with each other, so the shared Show
''' state used through ShowTestBase is not touched by two of these tests at once.
''' </summary>
<Collection("Show")>
Public Class DriveAndConnectionTests
    Inherits ShowTestBase

    <Fact>
    Public Sub SimulatedDriveIsDetectedWrittenReadAndReset()
        ' The drive works asynchronously, so every check below waits on a condition with WaitFor
        ' rather than asserting straight away.
        Dim d = NewIdleMotor().Drive
        Assert.True(WaitFor(Function() d.IsDriveIdle), $"drive {d.State}")
        Assert.Equal(Drive.DriveFamilyEnum.A800, d.DriveFamily)
        Assert.StartsWith("FR-A840", d.DriveModelNumber)

        d.ReadParameters()
        ' Idle alone is not taken as the read having finished; the wait also requires a positive
        ' encoder resolution.
        Assert.True(WaitFor(Function() d.IsDriveIdle AndAlso d.EncoderResolution.UserValue > 0), $"drive {d.State}")
        ' The third argument is a precision: both values are rounded to 3 decimal places before
        ' they are compared.
        Assert.Equal(60.0, d.BaseFrequency.UserValue, 3)
        Assert.Equal(4.0, d.Poles.UserValue, 3)
        ' The round trip sets 50, writes it, reads again and expects 50 back, where the first read
        ' gave 60.
        d.BaseFrequency.UserValue = 50
        d.WriteParameters()
        Assert.True(WaitFor(Function() d.IsDriveIdle), $"drive {d.State}")
        d.ReadParameters()
        Assert.True(WaitFor(Function() d.IsDriveIdle AndAlso d.EncoderResolution.UserValue > 0), $"drive {d.State}")
        Assert.Equal(50.0, d.BaseFrequency.UserValue, 3)
        Assert.Equal(1024.0, d.EncoderResolution.UserValue, 3)

        Dim states As New List(Of String)
        ' The handler is attached only after the reads and the write, so the list records only the
        ' states that Reset passes through.
        AddHandler d.PropertyChanged, Sub(s, e) If e.PropertyName = "State" Then states.Add(d.State.ToString())
        d.Reset()
        Assert.True(WaitFor(Function() d.IsDriveIdle), $"drive {d.State}")
        ' The final wait only sees Idle, so this checks the intermediate "End Reset Drive" state
        ' was actually passed through.
        Assert.Contains("End Reset Drive", states)
    End Sub

    ''' <summary>
    ''' The switchboard, with a group's default watchdog times, sends each member the group status
    ''' over UDP; the test plays the stagehand at 127.0.0.1, answers for a while, then falls silent.
    ''' </summary>
    <Fact>
    Public Sub SwitchboardFaultsTheGroupWhenAMotorStopsAnswering()
        Dim m = NewIdleMotor()
        m.Connection.Address = "127.0.0.1"
        ' The listener is bound before the board is created, so the board's first datagrams to the
        ' loopback port are not dropped for want of a socket.
        Using stagehand As New UdpClient(New IPEndPoint(IPAddress.Loopback, UdpSwitchboardConnection.SWITCHBOARD_PORT))
            ' With this timeout a silent board makes Receive throw after 2000 ms instead of
            ' blocking the test forever.
            stagehand.Client.ReceiveTimeout = 2000
            Dim faulted As Boolean
            Dim board As New Switchboard(New ObservableCollection(Of Motor) From {m}, New UdpSwitchboardConnection)
            AddHandler board.GroupFault, Sub(s, e) faulted = True
            Try
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                ' For 1500 ms each status datagram must be "34,1,0" plus a carriage return, and
                ' each one is answered with "34,1,0;".
                Dim answerUntil = DateTime.Now.AddMilliseconds(1500)
                While DateTime.Now < answerUntil
                    Dim message = Text.Encoding.ASCII.GetString(stagehand.Receive(remote))
                    Assert.Equal("34,1,0" & vbCr, message)
                    Dim reply = Text.Encoding.ASCII.GetBytes("34,1,0;")
                    stagehand.Send(reply, reply.Length, remote)
                End While
                ' Checked right after answering stops, to show that the replies kept the group
                ' from faulting.
                Assert.False(faulted, "faulted while the stagehand answered")
                Assert.True(WaitFor(Function() faulted, 3), "no timeout")
                Assert.Equal(MotorEnums.GroupStatuses.MotorTimedOut, m.GroupStatus)
                ' Each attempt reads one datagram, so further status messages are skipped until
                ' one arrives whose last field has changed from 0 to 1.
                Assert.True(WaitFor(Function() Text.Encoding.ASCII.GetString(stagehand.Receive(remote)) = "34,1,1" & vbCr, 3), "no stop sent")
            Finally
                ' Kill runs in Finally, ahead of the Using's disposal of the listener, so the
                ' board stops sending even when an assert fails.
                board.Kill()
            End Try
        End Using
    End Sub

#Region "Modbus device on 127.0.0.1"
    ''' <summary>
    ''' A Modbus connection pointed at a device listening on 127.0.0.1.
    ''' </summary>
    Private Shared Function DeviceConnection(device As TcpListener) As ConnectionModbus
        ' With port 0 the OS picks a free port, which LocalEndpoint reports only after Start; the
        ' listener never accepts, but the OS backlog still completes the client's connect.
        device.Start()
        Dim connection As New ConnectionModbus("127.0.0.1")
        connection.Port = DirectCast(device.LocalEndpoint, IPEndPoint).Port
        Return connection
    End Function

    ''' <summary>
    ''' A poll that throws stops the poller as Aborted; the program goes on.
    ''' </summary>
    <Fact>
    Public Sub PollerWhosePollFailsIsAborted()
        Dim device As New TcpListener(IPAddress.Loopback, 0)
        Dim connection = DeviceConnection(device)
        Try
            ' The poll function throws on every call.
            Dim poller As New ConnectionPoller(connection, Function() As String()
                                                               Throw New InvalidOperationException("poll failed")
                                                           End Function)
            connection.Connect()
            Assert.True(WaitFor(Function() poller.PollingStatus = ConnectionPoller.PollingStatusEnum.Aborted, 5), $"poller {poller.PollingStatus}")
            ' After a pause the status must still be Aborted, showing the poller is not restarted
            ' after the failure.
            Threading.Thread.Sleep(300)
            Assert.Equal(ConnectionPoller.PollingStatusEnum.Aborted, poller.PollingStatus)
        Finally
            connection.Disconnect()
            device.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The device stays silent; the first timeout's handler reconnects, and the watchdog goes on
    ''' watching the new link, so the silence times out again.
    ''' </summary>
    <Fact>
    Public Sub WatchdogKeepsWatchingALinkReconnectedOnItsTimeout()
        Dim device As New TcpListener(IPAddress.Loopback, 0)
        Dim connection = DeviceConnection(device)
        Dim watchdog As New ConnectionWatchdog(connection, 1000, 1000)
        Dim timeouts As Integer
        AddHandler watchdog.WatchdogTimeout, Sub(w, conn)
                                                 ' Increment returns the new count, so only the first
                                                 ' timeout reconnects; later ones are only counted.
                                                 If Threading.Interlocked.Increment(timeouts) = 1 Then
                                                     conn.Disconnect()
                                                     conn.Connect()
                                                     ' The handler blocks until the new link reports
                                                     ' Connected.
                                                     WaitFor(Function() conn.Status = ConnectionState.Connected, 5)
                                                 End If
                                             End Sub
        Try
            connection.Connect()
            ' A second timeout can only come from the watchdog still watching after the reconnect.
            Assert.True(WaitFor(Function() timeouts >= 2, 10), $"timeouts {timeouts}, running {watchdog.IsRunning}")
        Finally
            ' The timer is stopped first so that no timeout handler reconnects while the link is
            ' being torn down.
            watchdog.StopTimer()
            connection.Disconnect()
            device.Stop()
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' A motor cleared out of a group and then disconnected never reports synchronized again; it
    ''' must not hold back the group's next synchronized message.
    ''' </summary>
    <Fact>
    Public Sub SynchronizerForgetsMotorsClearedFromTheGroup()
        Dim group = Show.Instance.Stagehands.AddNewMotorGroup(False)
        Dim m = NewIdleMotor()
        group.Motors.Add(m)
        ' The synchronizer is built while m is still a member; the clear and the disconnect
        ' afterwards are what it has to notice.
        Dim sync As New ConnectionSynchronizer(group)
        group.Motors.Clear()
        m.Connection.Disconnect()
        sync.SendSameSynchronizedMessageToAll("go")
        ' "go" must come back even though m never reports synchronized.
        Assert.Equal("go", sync.GetSyncedMessage(Nothing))
    End Sub

    <Fact>
    Public Sub UdpRequestGoesToTheAddressTheCallerGives()
        Using target As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            target.Client.ReceiveTimeout = 2000
            ' The connection is made with the IPv6 loopback, while the request names the IPv4
            ' loopback and the target's OS-assigned port; "go" arriving at the target shows the
            ' request's address was used.
            Dim con As New SendReceiveUDPConnection("::1", 0)
            Try
                con.IssueRequest("ping", "127.0.0.1", CType(target.Client.LocalEndPoint, IPEndPoint).Port)
                Assert.False(con.UDPError)
                Assert.Equal("ping", Text.Encoding.ASCII.GetString(target.Receive(Nothing)))
            Finally
                con.UDPSocket.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The test plays an Arm drive at 127.0.0.1 that takes the header and first chunk, then drops.
    ''' </summary>
    <Fact>
    Public Sub ArmFirmwareUpdateReportsADriveThatDropsMidTransfer()
        Dim m = NewIdleMotor()
        m.Connection.Disconnect()
        Dim firmware = IO.Path.GetTempFileName()
        ' The firmware is 3000 zero bytes in a temp file, deleted in Finally.
        IO.File.WriteAllBytes(firmware, New Byte(2999) {})
        Try
            ' Update runs on a task so the test thread can act as the drive on port 8067.
            Dim update = Task.Run(Function() New MotorArmFirmwareUpdater(m, firmware).Update())
            Dim drive As TcpClient = Nothing
            Assert.True(WaitFor(Function()
                                    Try
                                        ' A refused connection throws SocketException, which is
                                        ' swallowed, so WaitFor retries until the updater's side
                                        ' accepts.
                                        drive = New TcpClient("127.0.0.1", 8067)
                                    Catch ex As SocketException
                                    End Try
                                    Return drive IsNot Nothing
                                End Function, 5))
            Dim buf(299) As Byte
            ' Read the header, answer with one byte, then read the first chunk.
            drive.GetStream().Read(buf, 0, buf.Length)
            drive.GetStream().Write(buf, 0, 1)
            drive.GetStream().Read(buf, 0, buf.Length)
            ' A linger time of zero makes Close reset the connection instead of closing it
            ' gracefully, so the drop is abrupt.
            drive.Client.LingerState = New LingerOption(True, 0)
            drive.Close()
            Assert.True(update.Wait(10000))
            ' The test expects the updater to return -3 for this drop, within the 10 s allowed
            ' above.
            Assert.Equal(-3, update.Result)
        Finally
            IO.File.Delete(firmware)
        End Try
    End Sub
End Class
