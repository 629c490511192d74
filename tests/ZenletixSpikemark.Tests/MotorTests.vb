Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Jogging
Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Simulation.Connection
Imports Zenletix.SpikemarkCore.Simulation.Stagehand.Motor

<Collection("Show")>
Public Class MotorTests
    Inherits ShowTestBase

    Private Shared Function IsShortOf(m As Motor, target As Double) As Boolean
        Return m.IsIdle AndAlso m.Speed.Value = 0 AndAlso m.Position.Value < target - 1000
    End Function

    ''' <summary>
    ''' As the pendant's step move does: the jog manager moves the motor to its start plus the
    ''' step, and the polling reports the positions on the way.
    ''' </summary>
    <Fact>
    Public Sub JogStepTakesASimulatedMotorToItsTargetReportingThePositionsOnTheWay()
        Dim m = NewIdleMotor()
        Dim target = m.Position.Value + 3000
        Dim jog As New MotorsJogManager(New IdentityStagehandList({m}, Show.Instance.Stagehands))
        Dim seen As New List(Of Double) From {m.Position.Value}
        jog.PrepJog()
        jog.IncrementJogPosition(3000, 0)

        Assert.True(WaitFor(Function()
                                If seen.Last() <> m.Position.Value Then seen.Add(m.Position.Value)
                                Return Math.Abs(m.Position.Value - target) < 1 AndAlso m.Speed.Value = 0
                            End Function), $"at {m.Position.Value} in {m.State.StateName}")
        Dim between = seen.Where(Function(p) p > seen.First() AndAlso p < target).ToList()
        Assert.True(between.Count >= 3, $"only {between.Count} positions reported on the way")
        Assert.Equal(between.OrderBy(Function(p) p), between)
        jog.EndJog()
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

    ''' <summary>
    ''' As the Load Cells menu's Alarms Off and Alarms On commands pass False and True.
    ''' </summary>
    <Fact>
    Public Sub LoadCellAlarmsOffThenOn()
        Dim m = AddMotor()
        m.LoadCell.ToggleAlarms(False)
        Assert.True(m.LoadCell.AlarmsDisabled)
        m.LoadCell.ToggleAlarms(True)
        Assert.False(m.LoadCell.AlarmsDisabled)
    End Sub

End Class
