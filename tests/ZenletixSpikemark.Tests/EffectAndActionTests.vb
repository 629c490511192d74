Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkCore.Persistence
Imports Zenletix.SpikemarkCore.SpikemarkActions

<Collection("Show")>
Public Class EffectAndActionTests
    Inherits ShowTestBase

    ''' <summary>
    ''' A cue on the playback, as the cue editor adds one, and the first step of its go sequence.
    ''' </summary>
    Private Shared Function AddCueStep(pb As Playback, ByRef cue As Cue) As SequenceStep
        cue = New Cue(Show.Instance.Cues.GetNextNewValidID)
        Show.Instance.Cues.InsertOrdered(cue)
        Return DirectCast(cue.AddNewPlaybackGoTrigger(pb).Executee, Sequence).AddNewSequenceStep()
    End Function

#Region "Modbus effect"
    ''' <summary>
    ''' Live (the Simulate menu off), the effect talks to the Modbus TCP device at its address: the
    ''' cue's write-coil movement sends function 5 for the movement's coil and value, and the
    ''' device's echo completes the cue.
    ''' </summary>
    <Fact>
    Public Sub ModbusWriteCoilMovementReachesTheDevice()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim effect = Show.Instance.Stagehands.AddNewModbusEffect()
        effect.UnitId = 3
        Dim device As New TcpListener(IPAddress.Loopback, 0)
        device.Start()
        Try
            Dim connection = DirectCast(effect.Connection, ConnectionModbus)
            connection.Address = "127.0.0.1"
            connection.Port = DirectCast(device.LocalEndpoint, IPEndPoint).Port
            Show.Instance.CueSelectionManager.IsSimulating = False
            effect.Connection.Connect()
            Assert.True(WaitFor(Function() effect.State Is effect.States(ModbusEffectStates.ModbusEffectState.StateEnum.Idle)), $"effect {effect.State}")
            Using client = device.AcceptTcpClient()
                Dim cue As Cue = Nothing
                AddCueStep(pb, cue).AddNewModbusWriteCoilMovement(effect).Position = New ModbusWriteCoilSpike(7, Stagehand.SwitchState.Activated)
                Show.Instance.PlaybackManager.LoadCue(cue)
                pb.Go()

                ' MBAP header (transaction, protocol, length, unit) and the PDU: function, address, value.
                Dim stream = client.GetStream()
                stream.ReadTimeout = 5000
                Dim frame(11) As Byte, read = 0
                While read < frame.Length
                    Dim n = stream.Read(frame, read, frame.Length - read)
                    Assert.True(n > 0, "connection closed")
                    read += n
                End While
                Assert.Equal(3, frame(6))
                Assert.Equal(5, frame(7))
                Assert.Equal(6, frame(8) * 256 + frame(9))
                Assert.Equal(&HFF00, frame(10) * 256 + frame(11))
                stream.Write(frame, 0, frame.Length)
                Assert.True(WaitFor(Function() cue.Status = MovementStateEnum.complete), $"cue {cue.Status}, effect {effect.State}")
            End Using
        Finally
            effect.Connection.Disconnect()
            device.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' A step's playback update action that sets playback 2's speed to 0, in a cue duplicated as
    ''' the cue list's duplicate command does: running the copy on playback 1 stops playback 2.
    ''' </summary>
    <Fact>
    Public Sub DuplicatedCueKeepsAPlaybackActionSettingSpeedZero()
        Dim pb1 = Show.Instance.PlaybackManager.AddPlayback()
        Dim pb2 = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue As Cue = Nothing
        Dim action = AddCueStep(pb1, cue).AddNewPlaybackAction()
        action.TargetPlayback = pb2
        action.SetProperty("Speed", 0)

        Dim copy = DirectCast(cue.Duplicate(Nothing), Cue)
        copy.CueNumber = Show.Instance.Cues.GetNextNewValidID()
        Show.Instance.Cues.InsertOrdered(copy)
        Show.Instance.PlaybackManager.LoadCue(copy)
        pb1.Go()

        Assert.True(WaitFor(Function() copy.Status = MovementStateEnum.complete), $"copy {copy.Status}")
        Assert.Equal(0, pb2.Speed)
    End Sub
#End Region

#Region "Fx input actions"
    ''' <summary>
    ''' The Fx unit behind the effect's simulated connection: it reports the input bits the test
    ''' sets, answers every request with "E-Stop" while its e-stop is held, and answers everything
    ''' else as the simulated unit does.
    ''' </summary>
    Private Class FxUnit
        Inherits Simulation.Stagehand.FX.FxSim

        Public Property InputBits As Integer
        Public Property EStop As Boolean

        Public Overrides Sub ProcessRequest(request As String)
            If EStop Then
                NotifyRequestProcessed("E-Stop;")
            ElseIf request.Split(","c)(0) = FxOpcodes.READ_ALL_INPUTS Then
                NotifyRequestProcessed(GenerateResponse(FxOpcodes.READ_ALL_INPUTS, InputBits))
            Else
                MyBase.ProcessRequest(request)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' An output action on input 1, added as the Fx panel's command adds it: the unit's output 2
    ''' follows the input.
    ''' </summary>
    <Fact>
    Public Sub FxInputActionSwitchesAnOutputWithTheInput()
        Dim fx = Show.Instance.Stagehands.AddNewFx()
        Dim unit As New FxUnit()
        DirectCast(fx.Connection, Simulation.Connection.SimConnection).Simulator = unit
        Dim action As New ActivateOutputFxAction(fx)
        fx.AddInputAction(1, action)
        action.Output = 2
        Assert.True(WaitFor(Function() fx.Input1State = Stagehand.SwitchState.Clear AndAlso fx.Output2State = Stagehand.SwitchState.Clear))

        unit.InputBits = 1
        Assert.True(WaitFor(Function() fx.Output2State = Stagehand.SwitchState.Activated), $"input {fx.Input1State}, output {fx.Output2State}")
        unit.InputBits = 0
        Assert.True(WaitFor(Function() fx.Output2State = Stagehand.SwitchState.Clear), $"input {fx.Input1State}, output {fx.Output2State}")
    End Sub

    ''' <summary>
    ''' The link to an e-stopped Fx unit drops and comes back while the stop is still held: the
    ''' unit stays e-stopped, and only the release returns it to Idle.
    ''' </summary>
    <Fact>
    Public Sub FxStaysEStoppedThroughALostLinkUntilTheStopIsReleased()
        Dim fx = Show.Instance.Stagehands.AddNewFx()
        Dim unit As New FxUnit()
        DirectCast(fx.Connection, Simulation.Connection.SimConnection).Simulator = unit
        Assert.True(WaitFor(Function() fx.FxState.StateName = "Idle"), fx.FxState.StateName)
        unit.EStop = True
        Assert.True(WaitFor(Function() fx.FxState.StateName = "EStopped"), fx.FxState.StateName)

        fx.Connection.Disconnect()
        fx.Connection.Connect()
        Threading.Thread.Sleep(300)
        Assert.Equal("EStopped", fx.FxState.StateName)
        unit.EStop = False
        Assert.True(WaitFor(Function() fx.FxState.StateName = "Idle"), fx.FxState.StateName)
    End Sub

    ''' <summary>
    ''' An Fx made inactive stays inactive when its link drops and comes back.
    ''' </summary>
    <Fact>
    Public Sub InactiveFxStaysInactiveThroughALostLink()
        Dim fx = Show.Instance.Stagehands.AddNewFx()
        Assert.True(WaitFor(Function() fx.FxState.StateName = "Idle"), fx.FxState.StateName)
        fx.Active = False
        fx.Connection.Disconnect()
        fx.Connection.Connect()
        Assert.False(fx.Active, fx.FxState.StateName)
    End Sub
#End Region

#Region "Motor actions"
    ''' <summary>
    ''' The motor action, added as the action toolbox adds it, offers the scenery sizes; one set as
    ''' the action editor saves it reaches the motor's scenery when the cue runs.
    ''' </summary>
    <Fact>
    Public Sub MotorActionSetsTheScenerySize()
        Dim m = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue As Cue = Nothing
        Dim action = AddCueStep(pb, cue).AddNewMotorAction()
        Assert.Equal({"Scenery Length", "Scenery Height", "Scenery Width"}, action.ActionableList.ActionableNames)

        action.TargetMotor = m
        action.SetProperty("Scenery Length", 12.5)
        Show.Instance.PlaybackManager.LoadCue(cue)
        pb.Go()
        Assert.True(WaitFor(Function() cue.Status = MovementStateEnum.complete), $"cue {cue.Status}")
        Assert.Equal(12.5, m.Scenery.WagonSizeX)
    End Sub

    ''' <summary>
    ''' A motor method action "Soft Stop", on a step a delay trigger starts while the motor runs to
    ''' 20, keeps its method through a save and open, and stops the motor well short of 20.
    ''' </summary>
    <Fact>
    Public Sub MotorMethodActionSoftStopsTheMotor()
        Dim m = AddMotor()
        m.Position.MaxForward = 30
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue = AddMoveCue(pb, m, 20, 2)
        Dim trigger = cue.GetChildrenOfType(Of SequenceStep)().Single().AddNewDelayTrigger()
        trigger.DelayMs = 2000
        Dim action = DirectCast(trigger.Executee, SequenceStep).AddNewMotorMethodAction()
        Assert.Equal({"Soft Stop", "CAT1 Stop", "Reset"}, action.ActionableList.ActionableNames)
        action.TargetMotor = m
        action.SetProperty("Soft Stop", Nothing)

        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".avs")
        Try
            Call New Disk(file, Show.Instance).Save()
            Show.Instance.ClearShow()
            Dim opened = New Disk(file, Show.Instance).Load()
            Dim motor = opened.Stagehands.OfType(Of Motor)().Single()
            Dim reopened = opened.Cues.Single()
            Assert.Equal("Soft Stop", reopened.GetChildrenOfType(Of MotorMethodAction)().Single().SetActionableName)
            Assert.True(WaitFor(Function() motor.IsIdle), $"motor {motor.State.StateName}")

            opened.PlaybackManager.LoadCue(reopened)
            opened.PlaybackManager.Playbacks.Single().Go()
            Assert.True(WaitFor(Function() motor.Position.Value > 0.5), $"motor {motor.State.StateName}")
            Assert.True(WaitFor(Function() motor.IsIdle AndAlso motor.Speed.Value = 0), $"motor {motor.State.StateName} at {motor.Position.Value}")
            Assert.True(motor.Position.Value < 10, $"motor ran on to {motor.Position.Value}")
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' An action put in place of another on an input: edits to the new one mark the Fx for saving,
    ''' edits to the one it replaced no longer do.
    ''' </summary>
    <Fact>
    Public Sub FxActionReplacedOnAnInputMarksTheFxDirty()
        Dim fx = Show.Instance.Stagehands.AddNewFx()
        Dim replaced As New ActivateOutputFxAction(fx, 1)
        Dim replacement As New ActivateOutputFxAction(fx, 2)
        fx.AddInputAction(1, replaced)
        fx.Input1Actions(0) = replacement

        fx.IsDirty = False
        replaced.IsDirty = False
        replaced.Output = 4
        Assert.False(fx.IsDirty, "the replaced action still marks the Fx")

        replacement.IsDirty = False
        replacement.Output = 3
        Assert.True(fx.IsDirty, "the new action does not mark the Fx")
    End Sub
#End Region

End Class
