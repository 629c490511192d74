Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports Zenletix.SpikemarkCore

<Collection("Show")>
Public Class DriveAndConnectionTests
    Inherits ShowTestBase

    <Fact>
    Public Sub SimulatedDriveIsDetectedWrittenReadAndReset()
        Dim d = NewIdleMotor().Drive
        Assert.True(WaitFor(Function() d.IsDriveIdle), $"drive {d.State}")
        Assert.Equal(Drive.DriveFamilyEnum.A800, d.DriveFamily)
        Assert.StartsWith("FR-A840", d.DriveModelNumber)

        d.ReadParameters()
        Assert.True(WaitFor(Function() d.IsDriveIdle AndAlso d.EncoderResolution.UserValue > 0), $"drive {d.State}")
        Assert.Equal(60.0, d.BaseFrequency.UserValue, 3)
        Assert.Equal(4.0, d.Poles.UserValue, 3)
        d.BaseFrequency.UserValue = 50
        d.WriteParameters()
        Assert.True(WaitFor(Function() d.IsDriveIdle), $"drive {d.State}")
        d.ReadParameters()
        Assert.True(WaitFor(Function() d.IsDriveIdle AndAlso d.EncoderResolution.UserValue > 0), $"drive {d.State}")
        Assert.Equal(50.0, d.BaseFrequency.UserValue, 3)
        Assert.Equal(1024.0, d.EncoderResolution.UserValue, 3)

        Dim states As New List(Of String)
        AddHandler d.PropertyChanged, Sub(s, e) If e.PropertyName = "State" Then states.Add(d.State.ToString())
        d.Reset()
        Assert.True(WaitFor(Function() d.IsDriveIdle), $"drive {d.State}")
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
        Using stagehand As New UdpClient(New IPEndPoint(IPAddress.Loopback, UdpSwitchboardConnection.SWITCHBOARD_PORT))
            stagehand.Client.ReceiveTimeout = 2000
            Dim faulted As Boolean
            Dim board As New Switchboard(New ObservableCollection(Of Motor) From {m}, New UdpSwitchboardConnection)
            AddHandler board.GroupFault, Sub(s, e) faulted = True
            Try
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                Dim answerUntil = DateTime.Now.AddMilliseconds(1500)
                While DateTime.Now < answerUntil
                    Dim message = Text.Encoding.ASCII.GetString(stagehand.Receive(remote))
                    Assert.Equal("34,1,0" & vbCr, message)
                    Dim reply = Text.Encoding.ASCII.GetBytes("34,1,0;")
                    stagehand.Send(reply, reply.Length, remote)
                End While
                Assert.False(faulted, "faulted while the stagehand answered")
                Assert.True(WaitFor(Function() faulted, 3), "no timeout")
                Assert.Equal(MotorEnums.GroupStatuses.MotorTimedOut, m.GroupStatus)
                Assert.True(WaitFor(Function() Text.Encoding.ASCII.GetString(stagehand.Receive(remote)) = "34,1,1" & vbCr, 3), "no stop sent")
            Finally
                board.Kill()
            End Try
        End Using
    End Sub
End Class
