Imports System.IO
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

    ''' <summary>
    ''' Two motors selected together in the stagehand jog manager: both jog at the paddle's speed
    ''' and both stop at the end of the jog.
    ''' </summary>
    <Fact>
    Public Sub JoggingTwoSelectedMotorsMovesAndStopsBoth()
        Dim a = NewIdleMotor()
        Dim b = NewIdleMotor()
        Dim startA = a.Position.Value, startB = b.Position.Value
        Dim states = Function() $"{a.State.StateName} at {a.Position.Value}, {b.State.StateName} at {b.Position.Value}"
        Dim jog As New StagehandJogManager()
        jog.SelectedStagehands = New ObjectModel.ObservableCollection(Of Stagehand) From {a, b}
        jog.PrepJog()
        jog.StartJog(128)
        Assert.True(WaitFor(Function()
                                jog.ChangeJogSpeed(255)
                                Return a.Position.Value > startA + 50 AndAlso b.Position.Value > startB + 50
                            End Function), states())
        jog.EndJog()
        Assert.True(WaitFor(Function() a.IsIdle AndAlso b.IsIdle AndAlso a.Speed.Value = 0 AndAlso b.Speed.Value = 0), states())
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
    ''' The e-stop is released while a drive fault is shown: once the drive fault clears the motor
    ''' leaves the faults, and a second press is an e-stop again. Each report goes to the state
    ''' only when it differs from the flag, as a status does.
    ''' </summary>
    <Fact>
    Public Sub EStopReleasedDuringADriveFaultIsNotReturnedToAndIsHeardWhenPressedAgain()
        Dim m As New Motor()
        Dim report = Sub(stopped As Boolean)
                         If stopped <> m.Faults.EStop Then m.State.EStopChanged(stopped)
                     End Sub
        Dim eStop = m.States(MotorState.MotorStateEnum.EStop)
        report(True)
        Assert.Same(eStop, m.State)
        m.Faults.DriveFault = Stagehand.SwitchState.Activated
        Assert.Same(m.States(MotorState.MotorStateEnum.DriveFault), m.State)
        report(False)
        m.Faults.DriveFault = Stagehand.SwitchState.Clear
        Assert.NotSame(eStop, m.State)
        report(True)
        Assert.Same(eStop, m.State)
    End Sub

    ''' <summary>
    ''' The link drops and comes back while the e-stop is held: the motor stays e-stopped.
    ''' </summary>
    <Fact>
    Public Sub EStopHeldThroughALostLinkStaysAnEStop()
        Dim m As New Motor()
        m.State.EStopChanged(True)
        m.State.NetworkClosed()
        m.State.NetworkConnected()
        Assert.Same(m.States(MotorState.MotorStateEnum.EStop), m.State)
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

    ''' <summary>
    ''' As the zone window's fields and its Accept Spikemark Values button (UpdateSLZPramsCommand)
    ''' do: a zone that differs from the stagehand's is a mismatch until it is sent.
    ''' </summary>
    <Fact>
    Public Sub AcceptingSpikemarkZoneValuesSendsThemAndEndsTheMismatch()
        Dim m = NewIdleMotor()
        Dim mismatch = m.States(MotorState.MotorStateEnum.SpeedLimitedZoneMismatch)
        m.Speed.ForwardSLZPosition = 50
        m.Speed.ForwardSLZSpeed = 2
        Assert.True(WaitFor(Function() m.State Is mismatch), m.State.StateName)
        Assert.False(m.IsRunning)
        m.Connection.IssueRequestNow(String.Format("{0},1,{1},{2},{3},{4}", MotorOpcodes.SET_SPEED_LIMITED_ZONE_PARAMS,
            m.Position.ConvertPositionToMotorUnits(m.Speed.ForwardSLZPosition), m.Speed.ConvertSpeedToMotorUnits(m.Speed.ForwardSLZSpeed),
            m.Position.ConvertPositionToMotorUnits(m.Speed.ReverseSLZPosition), m.Speed.ConvertSpeedToMotorUnits(m.Speed.RawReverseSLZSpeed)))
        Assert.True(WaitFor(Function() m.IsIdle), m.State.StateName)
        Assert.Equal(50.0, m.Speed.StagehandFwdSLZPosition)
    End Sub

    ''' <summary>
    ''' The firmware notice and Update Motor Firmware read Outdated and CurrentFirmwarePath, from
    ''' the files in the program's Firmware folder.
    ''' </summary>
    <Fact>
    Public Sub OnlyANewerFirmwareFileMarksTheMotorOutdatedAndNamesThatFile()
        Dim root = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Firmware")
        Dim connected = Function()
                            Dim m = NewIdleMotor()
                            Assert.True(WaitFor(Function() m.HardwareInfo.FirmwareVersion <> -1))
                            Return m
                        End Function
        Try
            Dim withNone = connected()
            Assert.False(withNone.HardwareInfo.Outdated)
            Dim dir = withNone.HardwareInfo.FirmwareDirectory
            Directory.CreateDirectory(dir)
            File.WriteAllText(Path.Combine(dir, $"{MotorSim.SIMULATED_FIRMWARE_VERSION}.bin"), "")
            Assert.False(connected().HardwareInfo.Outdated)
            Dim newer = Path.Combine(dir, $"{MotorSim.SIMULATED_FIRMWARE_VERSION + 1}.bin")
            File.WriteAllText(newer, "")
            Dim outdated = connected()
            Assert.True(outdated.HardwareInfo.Outdated)
            Assert.Equal(newer, outdated.HardwareInfo.CurrentFirmwarePath)
        Finally
            If Directory.Exists(root) Then Directory.Delete(root, True)
        End Try
    End Sub

    ''' <summary>
    ''' As the scaling wizard records each raw reading with its known weight and the load cell
    ''' window rounds and applies the result; the load cell then weighs the next reading with it.
    ''' </summary>
    <Fact>
    Public Sub ScalingWizardPointsGiveTheScaleTheLoadCellWeighsWith()
        Dim cell = New Motor().LoadCell
        Dim points As New List(Of Tuple(Of Double, Double))
        For Each p In {Tuple.Create(1000, 25.0), Tuple.Create(2000, 45.0), Tuple.Create(4000, 85.0)}
            cell.UpdateStatus(p.Item1, 0, False)
            points.Add(New Tuple(Of Double, Double)(cell.RawValue, p.Item2))
        Next
        Dim scale = LoadCell.CalculateScale(points)
        cell.ChangeValues(Math.Round(scale.Item1, 12, MidpointRounding.AwayFromZero), Math.Round(scale.Item2, 4, MidpointRounding.AwayFromZero),
                          cell.UnderweightThreshold, cell.OverweightThreshold, cell.AuxWeightThreshold)
        cell.UpdateStatus(3000, 0, False)
        Assert.Equal(65.0, cell.ScaledValue)
    End Sub

    ''' <summary>
    ''' The strict comparisons agree: a value equal to another, or within the threshold of it,
    ''' is neither less nor greater.
    ''' </summary>
    <Fact>
    Public Sub EqualValuesAreNeitherStrictlyLessNorGreater()
        Assert.False(Doubles.IsGreaterThan(5.0, 5.0))
        Assert.False(Doubles.IsLessThan(5.0, 5.0))
        Assert.False(Doubles.IsLessThan(5.0, 4.995))
        Assert.True(Doubles.IsLessThan(4.9, 5.0))
    End Sub

End Class
