Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Simulation.Connection
Imports Zenletix.SpikemarkCore.Simulation.Stagehand.Motor

<Collection("Show")>
Public Class MotorTests
    Implements IDisposable

    Public Sub New()
        Show.Instance.ClearShow()
        Show.Instance.CueSelectionManager.IsSimulating = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Show.Instance.ClearShow()
    End Sub

    Friend Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 15) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < deadline
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' A motor added to the simulating show, connected and idle, with soft limits far apart.
    ''' </summary>
    Friend Shared Function NewIdleMotor() As Motor
        Dim m = Show.Instance.Stagehands.AddNewMotor()
        m.Position.MaxForward = 100000
        m.Position.MinReverse = -100000
        Assert.True(WaitFor(Function() m.IsIdle), $"state {m.State.StateName}")
        Return m
    End Function

    Private Shared Function IsShortOf(m As Motor, target As Double) As Boolean
        Return m.IsIdle AndAlso m.Speed.Value = 0 AndAlso m.Position.Value < target - 1000
    End Function

    <Fact>
    Public Sub MoveToPositionTakesASimulatedMotorToTheTarget()
        Dim m = NewIdleMotor()
        m.Position.Scale = 100
        m.Speed.DefaultValue = 10
        m.Speed.DefaultAccel = 20
        Dim start = m.Position.Value
        Dim peak As Double = 0
        m.MoveToPosition(start + 20)
        Assert.True(WaitFor(Function()
                                peak = Math.Max(peak, m.Speed.Value)
                                Return m.Position.Value = start + 20 AndAlso m.Speed.Value = 0
                            End Function), $"at {m.Position.Value} in {m.State.StateName}")
        Assert.InRange(peak, 9.5, 10.5)
        ' The jog that moved it ends in auto mode, which leaves the motor idle.
        m.SetAutoMode()
        Assert.True(WaitFor(Function() m.IsIdle), m.State.StateName)
    End Sub

    <Fact>
    Public Sub SoftStopEndsARunningMovementShortOfItsTarget()
        Dim m = NewIdleMotor()
        Dim move As New MotorMovement(m)
        move.Position.Value = m.Position.Value + 50000
        m.LoadMovement(move)
        Assert.True(WaitFor(Function() m.IsLoaded), m.State.StateName)
        m.RunMovement(move)
        Assert.True(WaitFor(Function() m.Speed.Value > 0), m.State.StateName)
        m.SoftStop()
        Assert.True(WaitFor(Function() IsShortOf(m, move.Position.Value)), $"at {m.Position.Value} in {m.State.StateName}")
    End Sub

    <Fact>
    Public Sub SoftStopEndsAMoveToPositionAfterAFinishedMovement()
        Dim m = NewIdleMotor()
        Dim move As New MotorMovement(m)
        move.Position.Value = m.Position.Value + 100
        m.LoadMovement(move)
        Assert.True(WaitFor(Function() m.IsLoaded), m.State.StateName)
        m.RunMovement(move)
        Assert.True(WaitFor(Function() m.IsComplete), m.State.StateName)
        Dim target = m.Position.Value + 50000
        m.MoveToPosition(target)
        Assert.True(WaitFor(Function() m.Speed.Value > 0), m.State.StateName)
        m.SoftStop()
        Assert.True(WaitFor(Function() IsShortOf(m, target)), $"at {m.Position.Value} in {m.State.StateName}")
    End Sub

    <Fact>
    Public Sub MovePastASoftLimitIsRefused()
        Dim m = NewIdleMotor()
        Dim start = m.Position.Value
        m.Position.MaxForward = start + 500
        m.Position.MinReverse = start - 500
        m.MoveToPosition(start + 2000)
        m.MoveToPosition(start - 2000)
        Threading.Thread.Sleep(500)
        Assert.Equal(start, m.Position.Value)
        Assert.Equal(0, m.Speed.Value)
    End Sub

    <Fact>
    Public Sub ForwardLimitSwitchStopsTheMotorAndLetsItBackOff()
        Dim m = NewIdleMotor()
        Dim sim = DirectCast(DirectCast(m.Connection, SimConnection).Simulator, MotorSim)
        Dim start = m.Position.Value
        m.MoveToPosition(start + 50000)
        Assert.True(WaitFor(Function() m.Speed.Value > 0), m.State.StateName)
        sim.FwdLimit = True
        Assert.True(WaitFor(Function() m.State Is m.States(MotorState.MotorStateEnum.ForwardLimit)), m.State.StateName)
        Dim stoppedAt = m.Position.Value
        Assert.True(m.IsFaulted AndAlso stoppedAt < start + 50000)
        m.MoveToPosition(stoppedAt - 200)
        Assert.True(WaitFor(Function() m.Position.Value = stoppedAt - 200), $"at {m.Position.Value} in {m.State.StateName}")
    End Sub

End Class
