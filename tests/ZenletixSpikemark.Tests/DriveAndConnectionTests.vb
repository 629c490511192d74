Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports Zenletix.SpikemarkCore

<Collection("Show")>
Public Class DriveAndConnectionTests
    Implements IDisposable

    Public Sub New()
        Show.Instance.ClearShow()
        Show.Instance.CueSelectionManager.IsSimulating = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Show.Instance.ClearShow()
    End Sub

    Private Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 15) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < deadline
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    Private Shared Function NewIdleMotor() As Motor
        Dim m = Show.Instance.Stagehands.AddNewMotor()
        m.Position.MaxForward = 100000
        m.Position.MinReverse = -100000
        Assert.True(WaitFor(Function() m.IsIdle AndAlso m.Connection.Status = ConnectionState.Connected), $"state {m.State.StateName}")
        Return m
    End Function

    <Fact>
    Public Sub SimulatedMotorReportsItsPositionThroughPollingAsItMoves()
        Dim m = NewIdleMotor()
        Dim target = m.Position.Value + 3000
        Dim seen As New List(Of Double)
        m.MoveToPosition(target)
        Assert.True(WaitFor(Function()
                                If seen.Count = 0 OrElse seen.Last() <> m.Position.Value Then seen.Add(m.Position.Value)
                                Return Math.Abs(m.Position.Value - target) < 1
                            End Function), $"at {m.Position.Value}")
        Dim between = seen.Where(Function(p) p > seen.First() AndAlso p < target).ToList()
        Assert.True(between.Count >= 3, $"only {between.Count} positions reported on the way")
        Assert.Equal(between.OrderBy(Function(p) p), between)
    End Sub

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
    ''' The switchboard sends each group member the group status over UDP; the test plays the
    ''' stagehand at 127.0.0.1 and stops answering.
    ''' </summary>
    <Fact>
    Public Sub SwitchboardFaultsTheGroupWhenAMotorStopsAnswering()
        Dim m = NewIdleMotor()
        m.Connection.Address = "127.0.0.1"
        Using stagehand As New UdpClient(New IPEndPoint(IPAddress.Loopback, UdpSwitchboardConnection.SWITCHBOARD_PORT))
            stagehand.Client.ReceiveTimeout = 2000
            Dim faulted As Boolean
            Dim board As New Switchboard(New ObservableCollection(Of Motor) From {m}, New UdpSwitchboardConnection, 100, 400)
            AddHandler board.GroupFault, Sub(s, e) faulted = True
            Try
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                Dim answerUntil = DateTime.Now.AddMilliseconds(800)
                While DateTime.Now < answerUntil
                    Dim message = Text.Encoding.ASCII.GetString(stagehand.Receive(remote))
                    Assert.Equal("34,1,0" & vbCr, message)
                    Dim reply = Text.Encoding.ASCII.GetBytes("34,1,0;")
                    stagehand.Send(reply, reply.Length, remote)
                End While
                Assert.False(faulted, "faulted while the stagehand answered")
                Assert.True(WaitFor(Function() faulted, 2), "no timeout")
                Assert.Equal(MotorEnums.GroupStatuses.MotorTimedOut, m.GroupStatus)
                Assert.True(WaitFor(Function() Text.Encoding.ASCII.GetString(stagehand.Receive(remote)) = "34,1,1" & vbCr, 2), "no stop sent")
            Finally
                board.Kill()
            End Try
        End Using
    End Sub
End Class
