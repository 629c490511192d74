Imports System.IO
Imports System.Net
Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Persistence

''' <summary>
''' The "Show" collection keeps these tests from running in parallel with others that use the shared
''' Show.Instance.
''' </summary>
<Collection("Show")>
Public Class PersistenceTests
    Inherits ShowTestBase

    ''' <summary>
    ''' xUnit creates a new instance per test, so each test gets its own GUID-named temp folder and
    ''' files never collide between tests.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "spikemark-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    ''' <summary>
    ''' The base cleanup runs first, then the folder and everything the test wrote into it is
    ''' deleted recursively.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub SavedShowOpensIntoAnEmptyShowWithTheSameContent()
        Dim s = Show.Instance
        ' The show built here covers each part the file must keep: motor limits, scenery and
        ' spikes, a group, an Fx, a cue with a sequence, a trigger, a preset, and UDP and OSC
        ' settings.
        Dim m1 = s.Stagehands.AddNewMotor()
        m1.Name = "Wagon"
        m1.Position.MaxForward = 120
        m1.Position.MinReverse = -5
        m1.Scenery.WagonStyle = WagonType.turntable
        m1.Scenery.WagonSizeX = 3.5
        Dim top As New Spikes.Spike("Top", 42)
        m1.Spikes.Add(top)
        Dim m2 = s.Stagehands.AddNewMotor()
        m2.Name = "Lift"
        Dim group = s.Stagehands.AddNewMotorGroup(False)
        group.Name = "Pair"
        ' Both motors move into the group, so after opening they are reached through g.Motors
        ' rather than the top-level list.
        group.AddMotorFromShowToGroup(m1)
        group.AddMotorFromShowToGroup(m2)
        Dim fx = s.Stagehands.AddNewFx()
        fx.Name = "Fog"
        fx.Output1Name = "Pump"
        Dim playback = s.PlaybackManager.AddPlayback()
        Dim cue As New Cue(s.Cues.GetNextNewValidID())
        cue.Description = "Opening"
        s.Cues.InsertOrdered(cue)
        ' Adding a playback go trigger gives a Sequence as its executee; steps and triggers are
        ' added to that sequence.
        Dim sequence = DirectCast(cue.AddNewPlaybackGoTrigger(playback).Executee, Sequence)
        Dim move = sequence.AddNewSequenceStep().AddNewMotorMovement(m1)
        ' The movement points at the spike object itself. The open must restore the link to that
        ' same spike, as the Assert.Same check below requires.
        move.Position = top
        sequence.AddNewSequenceStep().AddNewFxMovement(fx)
        Dim trigger = sequence.AddNewPositionTrigger(m2)
        trigger.WatchPosition = 7.5
        Dim preset As New Preset(sequence)
        preset.Description = "Reset"
        s.Presets.Add(preset)
        s.UDPController.Connection.RemoteAddress = IPAddress.Loopback
        s.UDPController.Connection.Port = 9123
        s.UDPController.InsertOrRenameOutput(m1, "wagon-out")
        s.OSCController.Connection.RemoteAddress = IPAddress.Loopback
        s.OSCController.Connection.Port = 9124

        Dim file = Path.Combine(_dir, "Show.avs")
        ' Call is needed in Visual Basic to run a method on a New expression as a statement.
        Call New Disk(file, s).Save()
        ' The show is cleared and checked empty, so everything found afterwards came from the
        ' file.
        s.ClearShow()
        Assert.Empty(s.Stagehands)
        ' Load opens into the same Show instance s and returns the opened show.
        Dim opened = New Disk(file, s).Load()

        Dim g = opened.Stagehands.OfType(Of MotorGroup).Single()
        Assert.Equal("Pair", g.Name)
        ' Member order must survive: Wagon first, Lift second.
        Assert.Equal({"Wagon", "Lift"}, g.Motors.Select(Function(m) m.Name))
        Dim w = g.Motors(0)
        Assert.Equal(120.0, w.Position.MaxForward)
        Assert.Equal(-5.0, w.Position.MinReverse)
        Assert.Equal(WagonType.turntable, w.Scenery.WagonStyle)
        Assert.Equal(3.5, w.Scenery.WagonSizeX)
        Assert.Equal("Pump", opened.Stagehands.OfType(Of Fx).Single().Output1Name)
        Dim c = opened.Cues.Single()
        Assert.Equal("Opening", c.Description)
        ' Group movements are filtered out, leaving the single motor movement of the first step.
        Dim mm = c.GetChildrenOfType(Of MotorMovement)().Single(Function(x) Not TypeOf x Is GroupMovement)
        Assert.Same(w, mm.Motor)
        Assert.Same(w.Spikes.Single(Function(x) x.Name = "Top"), mm.Position)
        Assert.Equal(42.0, mm.Position.Value)
        Assert.Single(c.GetChildrenOfType(Of FxMovement)())
        Dim t = c.GetChildrenOfType(Of Triggers.PositionTrigger)().Single()
        Assert.Equal(7.5, t.WatchPosition)
        ' The position trigger must point at the reopened Lift, which is the group's second
        ' member.
        Assert.Same(g.Motors(1), t.Motor)
        Dim p = opened.Presets.Single()
        Assert.Equal("Reset", p.Description)
        ' The preset must refer to the very sequence opened in the cue, not a separate one.
        Assert.Same(c.GetChildrenOfType(Of Sequence)().Single(), p.PresetSequence)
        Assert.Equal(9123, opened.UDPController.Connection.Port)
        ' The UDP output named for the Wagon must reattach to the reopened Wagon.
        Assert.Equal("wagon-out", opened.UDPController.Outputs.OfType(Of ShowControlOutput.BaseStagehandCommunicationOutput).Single(Function(o) o.Stagehand Is w).OutputName)
        Assert.Equal(9124, opened.OSCController.Connection.Port)
    End Sub

    <Fact>
    Public Sub VersionTwoLinkWithoutATypeIsSkippedAndTheRestOpens()
        Dim file = Path.Combine(_dir, "Old.avs")
        ' A version 2 show with two cues and a link that has no linkType element.
        Call <show><version>2</version>
                 <cue><id>1</id><description>First</description></cue>
                 <cue><id>2</id><description>Second</description></cue>
                 <link><parentCue>1</parentCue><childCue>2</childCue></link>
             </show>.Save(file)

        Dim opened = New Disk(file, Show.Instance).Load()

        ' Both cues still open. The typed timeCueLink test below instead expects its two cues to
        ' merge into one.
        Assert.Equal(2, opened.Cues.Count)
    End Sub

    <Fact>
    Public Sub VersionTwoNewFromShowTakesTheFilesRunOnlyMode()
        Dim doc = <?xml version="1.0"?><show><version>2</version><runOnlyMode>true</runOnlyMode></show>

        ' The XML document goes straight to the converter with no file on disk, along with an
        ' empty settings list.
        Dim loaded = New V2.Version2NewFromShow().Load(doc, New List(Of ISettings))

        Assert.True(loaded.RunOnlyMode)
    End Sub

    <Fact>
    Public Sub OldShowOpenedAsNewKeepsItsOscInputTrigger()
        ' Adding 1 to the current port makes the file's value differ, so the check proves the port
        ' was taken from the file.
        Dim port = Show.Instance.OSCTrigger.TriggerConnection.Port + 1
        Dim old = Path.Combine(_dir, "Old.avs")
        Call <show><version>2</version><oscInputTrigger><triggerPort><%= port %></triggerPort></oscInputTrigger></show>.Save(old)

        ' LoadNewFromShow gets one EmptySettings, and Call discards its result.
        Call New Disk(old, Show.Instance).LoadNewFromShow(New List(Of ISettings) From {New Disk.EmptySettings})

        Assert.Equal(port, Show.Instance.OSCTrigger.TriggerConnection.Port)
    End Sub

    <Fact>
    Public Sub VersionTwoFileIsConvertedIntoCuesWithSequences()
        Dim motorId = Guid.NewGuid()
        ' Builds a motorMovement element for the Wagon's id at the given position, each with a
        ' fresh spike id.
        Dim move = Function(pos As Integer) <motorMovement><motorID><%= motorId %></motorID><speed>3</speed><accel>2</accel>
                                                <spike><id><%= Guid.NewGuid() %></id><value><%= pos %></value></spike></motorMovement>
        Dim file = Path.Combine(_dir, "Old.avs")
        Call <show><version>2</version>
                 <motor><name>Wagon</name><id><%= motorId %></id><maxFwdPosition>50</maxFwdPosition></motor>
                 <cue><id>1</id><description>Fly &amp; track</description><%= move(10) %></cue>
                 <cue><id>2</id><description>Second</description><%= move(20) %></cue>
                 <link><linkType>timeCueLink</linkType><parentCue>1</parentCue><childCue>2</childCue><delaySeconds>2.5</delaySeconds></link>
                 <preset><baseCue>1</baseCue><name>Top</name></preset>
             </show>.Save(file)

        Dim disk As New Disk(file, Show.Instance)
        Dim opened = disk.Load()

        ' The disk records that it read a V2 file.
        Assert.Equal(Disk.SaveVersion.V2, disk.Version)
        ' The opened show takes the original full path with ".converted.avs" appended.
        Assert.Equal(file & ".converted.avs", opened.FileName)
        Dim wagon = opened.Stagehands.OfType(Of Motor).Single()
        Assert.Equal(50.0, wagon.Position.MaxForward)
        Dim cue = opened.Cues.Single()
        Assert.Equal("Fly  track", cue.Notes)
        Dim trigger = cue.GetChildrenOfType(Of Triggers.DelayTrigger)().Single()
        Assert.Equal(2500.0, trigger.DelayMs)
        Dim moves = cue.GetChildrenOfType(Of MotorMovement)()
        ' Positions are sorted before comparing, so the test does not depend on the order the
        ' moves are returned in.
        Assert.Equal({10.0, 20.0}, moves.Select(Function(m) m.Position.Value).OrderBy(Function(v) v))
        Assert.All(moves, Sub(m) Assert.Same(wagon, m.Motor))
        Assert.Equal(3.0, moves(0).Speed)
        ' The preset's name element becomes its Description.
        Assert.Equal("Top", opened.Presets.Single().Description)
    End Sub

    <Fact>
    Public Sub ExportedMotorImportsWithTheSameSettings()
        Dim motor = Show.Instance.Stagehands.AddNewMotor()
        motor.Name = "Lift"
        motor.Position.MaxForward = 80
        motor.Position.Tolerance = 0.5
        motor.Speed.Max = 30
        motor.Connection.Address = "127.0.0.1"
        motor.Scenery.WagonSizeZ = 6
        motor.Scenery.WagonOriginX = 2
        Dim stepSpike As New Spikes.Spike("Step", 0)
        ' The step spike's value comes from the motor's Position plus an offset of 5.
        stepSpike.ValueStrategy = New Spikes.IncrementValueStrategy(motor.Position, motor) With {.Offset = 5}
        motor.Spikes.Add(stepSpike)
        Dim file = Path.Combine(_dir, "Lift.mtr")
        ' This Disk gets no show; the export writes only this motor.
        Call New Disk(file) With {.Saver = New V2.Version2MotorExport(motor)}.Save()
        Show.Instance.ClearShow()

        ' The import adds the motor to Show.Instance, which was cleared just above.
        Call New Disk(file) With {.Loader = New V2.Version2MotorImport(Show.Instance)}.Load()

        Dim back = Show.Instance.Stagehands.OfType(Of Motor).Single()
        Assert.Equal("Lift", back.Name)
        Assert.Equal(80.0, back.Position.MaxForward)
        Assert.Equal(0.5, back.Position.Tolerance)
        Assert.Equal(30.0, back.Speed.Max)
        Assert.Equal("127.0.0.1", back.Connection.Address)
        Assert.Equal(6.0, back.Scenery.WagonSizeZ)
        Assert.Equal(2.0, back.Scenery.WagonOriginX)
        Dim strategy = back.Spikes.Single().ValueStrategy
        Assert.IsType(Of Spikes.IncrementValueStrategy)(strategy)
        Assert.Equal(5.0, strategy.Offset)
        ' The strategy must be rewired to the imported motor's own Position, not left on the
        ' original motor's.
        Assert.Same(back.Position, strategy.StartingValueProvider)
    End Sub

    <Fact>
    Public Sub SceneryConversionMapperReadsBackTheSceneryItSaved()
        Dim motor = Show.Instance.Stagehands.AddNewMotor()
        motor.Scenery.WagonStyle = WagonType.winch
        motor.Scenery.WagonSizeX = 4
        motor.Scenery.WagonOriginX = 1
        motor.Scenery.TrackOrientationY = 30
        Dim doc As New XDocument
        ' Writing through XDocument.CreateWriter inside a motor element gives the layout the
        ' mapper reads. The Using block closes the writer, and that is when its content lands in
        ' doc.
        Using writer = doc.CreateWriter()
            writer.WriteStartElement("motor")
            Call New SceneryDataConversionMapper().Save(writer, motor.Scenery)
            writer.WriteEndElement()
        End Using

        ' The scenery is read back from the motor root element onto a fresh motor.
        Dim back = New SceneryDataConversionMapper().Load(doc.Root, Show.Instance.Stagehands.AddNewMotor())

        Assert.Equal({30.0, 1.0}, {back.TrackOrientationY, back.WagonOriginX})
    End Sub

    ''' <summary>
    ''' Duplicate Stagehand adds a copy of the selected motor through AddNewMotor without its address.
    ''' </summary>
    <Fact>
    Public Sub DuplicatedMotorKeepsScaleLimitsAndSpikesUnderANewIdAndName()
        Dim motor = AddMotor()
        motor.Name = "Lift"
        motor.Position.MinReverse = -2
        Dim stepSpike As New Spikes.Spike("Step", 0)
        stepSpike.ValueStrategy = New Spikes.IncrementValueStrategy(motor.Position, motor) With {.Offset = 5}
        motor.Spikes.Add(New Spikes.Spike("Top", 8))
        motor.Spikes.Add(stepSpike)

        ' The copy goes straight into the show's list under a new ID, with " - Copy" appended to
        ' the name.
        Dim copy = Show.Instance.Stagehands.AddNewMotor(motor, False)

        Assert.Contains(copy, Show.Instance.Stagehands)
        Assert.NotEqual(motor.ID, copy.ID)
        Assert.Equal("Lift - Copy", copy.Name)
        ' Scale 1000 and MaxForward 10 come across from the original, together with the -2
        ' MinReverse set here.
        Assert.Equal({1000.0, 10.0, -2.0}, {copy.Position.Scale, copy.Position.MaxForward, copy.Position.MinReverse})
        Assert.Equal({"Top", "Step"}, copy.Spikes.Select(Function(s) s.Name))
        Assert.Equal(8.0, copy.Spikes(0).Value)
        ' No spike object is shared between the copy and the original; each copy spike is a new
        ' instance with the same name and value.
        Assert.DoesNotContain(copy.Spikes, Function(s) motor.Spikes.Contains(s))
        Assert.Equal(5.0, copy.Spikes(1).ValueStrategy.Offset)
        ' The copied increment strategy reads from the copy's Position.
        Assert.Same(copy.Position, copy.Spikes(1).ValueStrategy.StartingValueProvider)
    End Sub

    <Fact>
    Public Sub EachKindOfStagehandExportsAndImports()
        Dim hands = Show.Instance.Stagehands
        Dim fx = hands.AddNewFx()
        fx.Input2Name = "Door"
        Dim messenger = hands.AddNewMessenger()
        ' The connection is cast to its UDP type to reach Port. The values 7001 and 7002 tell the
        ' two connections apart in the checks.
        CType(messenger.Connection, ConnectionUDP).Port = 7001
        Dim osc = hands.AddNewOSCStagehand()
        CType(osc.Connection, OSCStagehandConnection).Port = 7002
        Dim modbus = hands.AddNewModbusEffect()
        modbus.UnitId = 9
        Dim group = hands.AddNewMotorGroup(True)
        group.AddMotorFromShowToGroup(hands.AddNewMotor())
        ' Limits, default speed and a spike are set on the group after its member has joined.
        group.Position.MaxForward = 40
        group.Speed.DefaultValue = 12
        group.Spikes.Add(New Spikes.Spike("Mark", 20))
        Dim all As Stagehand() = {fx, messenger, osc, modbus, group}
        ' Each stagehand is named by its index and exported to its own file, 0.stgh to 4.stgh.
        For i = 0 To all.Length - 1
            all(i).Name = "Hand" & i
            Call New Disk(Path.Combine(_dir, i & ".stgh")) With {.Saver = New V2.Version2StagehandExport(all(i))}.Save()
        Next
        Show.Instance.ClearShow()

        ' Importing in the same index order lets the name and type checks below compare element by
        ' element.
        For i = 0 To all.Length - 1
            Call New Disk(Path.Combine(_dir, i & ".stgh")) With {.Loader = New V2.Version2StagehandImport(Show.Instance)}.Load()
        Next

        Assert.Equal(all.Select(Function(h) h.Name), hands.Cast(Of Stagehand).Select(Function(h) h.Name))
        Assert.Equal(all.Select(Function(h) h.GetType()), hands.Cast(Of Stagehand).Select(Function(h) h.GetType()))
        Assert.Equal("Door", hands.OfType(Of Fx).Single().Input2Name)
        ' CInt turns the UDP port into an Integer so it compares with 7001.
        Assert.Equal(7001, CInt(CType(hands.OfType(Of Messenger).Single().Connection, ConnectionUDP).Port))
        Assert.Equal(7002, CType(hands.OfType(Of OSCStagehand).Single().Connection, OSCStagehandConnection).Port)
        Assert.Equal(9, hands.OfType(Of ModbusEffect).Single().UnitId)
        Dim g = hands.OfType(Of MotorGroup).Single()
        Assert.True(g.IsLocked)
        ' The member motor comes back with MaxForward 40, the same as the group's.
        Assert.Equal(40.0, g.Motors.Single().Position.MaxForward)
        Assert.Equal({40.0, 12.0, 20.0}, {g.Position.MaxForward, g.Speed.DefaultValue, g.Spikes.Single().Value})
    End Sub

    <Fact>
    Public Sub MachineLibraryLoadsItsDefaultItems()
        ' The built-in items must include Pushstick V2 with its limits and a thumbnail, and also a
        ' Turntable.
        MachineLibrary.MachineLibrary.Instance.LoadDefaultLibrary()

        Dim items = MachineLibrary.MachineLibrary.Instance.Items
        Dim push = items.Single(Function(i) i.Name = "Pushstick V2")
        Assert.Equal(120.0, push.Motor.Position.MaxForward)
        Assert.Equal(24.0, push.Motor.Speed.Max)
        Assert.Contains(items, Function(i) i.Name = "Turntable")
        Assert.NotEmpty(push.Thumbnail)

        Dim lift = Show.Instance.Stagehands.AddNewMotor()
        lift.Position.MaxForward = 33
        ' A new item made from the lift with a three-byte thumbnail, so the test can check the
        ' bytes survive.
        Dim added As New MachineLibrary.MachineLibraryItem(lift) With {.Name = "Lift", .Thumbnail = {1, 2, 3}}
        Dim count = items.Count
        MachineLibrary.MachineLibrary.Instance.Add(added)
        Dim file = Path.Combine(_dir, "Library.xml")
        ' The Using block closes the writer, so the file is complete before it is read back.
        Using writer = Xml.XmlWriter.Create(file)
            MachineLibrary.MachineLibrary.Instance.Save(writer)
        End Using
        MachineLibrary.MachineLibrary.Instance.Load(XDocument.Load(file))

        Dim back = MachineLibrary.MachineLibrary.Instance.Items.Last()
        ' A count of only one more after Load shows that loading replaces the items rather than
        ' appending to them.
        Assert.Equal(count + 1, MachineLibrary.MachineLibrary.Instance.Items.Count)
        Assert.Equal("Lift", back.Name)
        Assert.Equal(33.0, back.Motor.Position.MaxForward)
        Assert.Equal(New Byte() {1, 2, 3}, back.Thumbnail)
    End Sub

    <Fact>
    Public Sub FileThatIsNotAShowIsRefused()
        Dim file = Path.Combine(_dir, "notes.avs")
        ' Plain text that is not XML.
        IO.File.WriteAllText(file, "cue 1: go")
        Dim disk As New Disk(file, Show.Instance)
        Dim failed As String = Nothing
        ' The handler records the file name reported when opening fails.
        AddHandler disk.FileFailedToOpen, Sub(sender, name) failed = name

        Assert.Throws(Of Exceptions.FileFormatException)(Function() disk.Load())
        Assert.Equal(file, failed)
        ' Assert.Throws matches the exact type, so a missing file must raise a plain Exception
        ' with this message.
        Dim missing = Assert.Throws(Of Exception)(Function() New Disk(Path.Combine(_dir, "gone.avs")).Load())
        Assert.Equal("File not found.", missing.Message)
    End Sub

    <Fact>
    Public Sub SavingOverAShowKeepsTheBackupTheRegistryAsksFor()
        ' The current setting is kept and restored in Finally, because the registry outlives the
        ' test.
        Dim before = Disk.LoadShouldSaveFromRegistry()
        Dim file = Path.Combine(_dir, "Show.avs")
        Try
            ' With False, a second save over the same file keeps the previous contents as
            ' Show_backup.avs.
            Disk.UpdateShouldSaveRegistry(False)
            Call New Disk(file, Show.Instance).Save()
            Dim first = IO.File.ReadAllText(file)
            ' Adding a motor makes the second save differ from the first, so the backup comparison
            ' is meaningful.
            Show.Instance.Stagehands.AddNewMotor()
            Call New Disk(file, Show.Instance).Save()
            Assert.Equal(first, IO.File.ReadAllText(Path.Combine(_dir, "Show_backup.avs")))

            ' With True, backups go into a Show_backups folder as Show_backup_*.avs, and one save
            ' yields exactly one.
            Disk.UpdateShouldSaveRegistry(True)
            Assert.True(New Disk(file).ShouldSaveMultipleBackups)
            Call New Disk(file, Show.Instance).Save()
            Assert.Single(Directory.GetFiles(Path.Combine(_dir, "Show_backups"), "Show_backup_*.avs"))
        Finally
            Disk.UpdateShouldSaveRegistry(before)
        End Try
    End Sub

    <Fact>
    Public Sub SequenceTriggersOpenInTheOrderTheyWereSaved()
        Dim m = AddMotor()
        ' AddMoveCue gives a cue whose sequence starts with one step holding a motor move to 5.
        Dim cue = AddMoveCue(Show.Instance.PlaybackManager.AddPlayback(), m, 5)
        Dim sequence = cue.GetChildrenOfType(Of Sequence)().Single()
        sequence.AddNewPositionTrigger(m).WatchPosition = 2
        sequence.AddNewDelayTrigger().DelayMs = 500
        Dim file = Path.Combine(_dir, "Show.avs")
        Call New Disk(file, Show.Instance).Save()
        Show.Instance.ClearShow()

        Dim opened = New Disk(file, Show.Instance).Load()

        Dim back = opened.Cues.Single().GetChildrenOfType(Of Sequence)().Single()
        ' Children must come back in saved order: the step, then the position trigger, then the
        ' delay trigger.
        Assert.Equal({GetType(SequenceStep), GetType(Triggers.PositionTrigger), GetType(Triggers.DelayTrigger)}, back.Children.Select(Function(c) c.GetType()))
    End Sub

    <Fact>
    Public Sub StepMovesOpenInTheOrderTheyWereSaved()
        Dim m = AddMotor()
        Dim fx = Show.Instance.Stagehands.AddNewFx()
        Dim cue = AddMoveCue(Show.Instance.PlaybackManager.AddPlayback(), m, 5)
        Dim stp = cue.GetChildrenOfType(Of SequenceStep)().Single()
        stp.AddNewFxMovement(fx)
        ' A one-argument Spike gives the value 7, which is checked below on the third child.
        stp.AddNewMotorMovement(AddMotor()).Position = New Spikes.Spike(7)
        Dim file = Path.Combine(_dir, "Show.avs")
        Call New Disk(file, Show.Instance).Save()
        Show.Instance.ClearShow()

        Dim opened = New Disk(file, Show.Instance).Load()

        Dim back = opened.Cues.Single().GetChildrenOfType(Of SequenceStep)().Single()
        ' Motor, Fx, motor is the order they were added.
        Assert.Equal({GetType(MotorMovement), GetType(FxMovement), GetType(MotorMovement)}, back.Children.Select(Function(c) c.GetType()))
        Assert.Equal(7.0, DirectCast(back.Children(2), MotorMovement).Position.Value)
    End Sub

    <Fact>
    Public Sub NestedTriggersOpenUnderTheTriggerTheyWereSavedUnder()
        Dim m = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue = AddMoveCue(pb, m, 5)
        Dim position = cue.GetChildrenOfType(Of Sequence)().Single().AddNewPositionTrigger(m)
        ' The same nesting is built under two parents: the cue's go trigger and the sequence's
        ' position trigger.
        For Each parent In {cue.Executees.OfType(Of Triggers.PlaybackGoTrigger)().Single(), position}
            Dim delay As New Triggers.DelayTrigger(Guid.NewGuid(), New Triggers.ChainedExecutionStrategy())
            ' Each parent gets a delay holding a nested delay in its AndTriggers, and a go trigger
            ' for the same playback in its OrTriggers.
            delay.AndTriggers.Add(New Triggers.DelayTrigger(Guid.NewGuid(), New Triggers.ChainedExecutionStrategy()))
            parent.AndTriggers.Add(delay)
            parent.OrTriggers.Add(New Triggers.PlaybackGoTrigger(Guid.NewGuid(), pb, New Triggers.ChainedExecutionStrategy()))
        Next
        Dim file = Path.Combine(_dir, "Show.avs")
        Call New Disk(file, Show.Instance).Save()
        Show.Instance.ClearShow()

        Dim opened = New Disk(file, Show.Instance).Load()

        Dim c = opened.Cues.Single()
        For Each back In {c.Executees.OfType(Of Triggers.PlaybackGoTrigger)().Single(), c.GetChildrenOfType(Of Triggers.PositionTrigger)().Single()}
            ' For both parents there must be exactly one AndTrigger, itself holding one
            ' AndTrigger, and one OrTrigger.
            Assert.Single(Assert.Single(back.AndTriggers).AndTriggers)
            Dim go = Assert.IsType(Of Triggers.PlaybackGoTrigger)(Assert.Single(back.OrTriggers))
            ' The reopened go trigger must resolve to the reopened playback with the same number.
            Assert.Same(opened.PlaybackManager.GetPlaybackByNumber(pb.Number), go.Playback)
        Next
    End Sub

    <Fact>
    Public Sub MotorActionValueOpensUnchangedUnderACommaDecimalCulture()
        Dim m = AddMotor()
        Dim cue = AddMoveCue(Show.Instance.PlaybackManager.AddPlayback(), m, 5)
        Dim action = cue.GetChildrenOfType(Of SequenceStep)().Single().AddNewMotorAction()
        action.TargetMotor = m
        ' Scenery Length is set to 1.5, a value whose text form depends on the decimal separator.
        action.SetProperty("Scenery Length", 1.5)
        Dim file = Path.Combine(_dir, "Show.avs")
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' de-DE writes decimals with a comma, and both the save and the open run under it.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Call New Disk(file, Show.Instance).Save()
            Show.Instance.ClearShow()

            Dim opened = New Disk(file, Show.Instance).Load()

            Dim back = opened.Cues.Single().GetChildrenOfType(Of SpikemarkActions.MotorUpdateAction)().Single()
            Assert.Equal(1.5, CDbl(back.SetPropertyValue))
        Finally
            ' The thread's culture is put back so later tests are not affected.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub ShowSavedInRunOnlyModeOpensInRunOnlyMode()
        Dim file = Path.Combine(_dir, "Show.avs")
        Show.Instance.RunOnlyMode = True
        Call New Disk(file, Show.Instance).Save()
        Dim old = Path.Combine(_dir, "Old.avs")
        ' A version 2 file carrying the same flag.
        Call <show><version>2</version><runOnlyMode>true</runOnlyMode></show>.Save(old)
        Dim settings As New List(Of ISettings) From {New Disk.EmptySettings}

        For Each name In {file, old}
            ' Each open starts from a cleared show. Both Load and LoadNewFromShow must bring the
            ' flag back for both files.
            Show.Instance.ClearShow()
            Assert.True(New Disk(name, Show.Instance).Load().RunOnlyMode, name)
            Show.Instance.ClearShow()
            Assert.True(New Disk(name, Show.Instance).LoadNewFromShow(settings).RunOnlyMode, name)
        Next
    End Sub

    <Fact>
    Public Sub StagehandConnectionSettingsOpenAsSaved()
        Dim hands = Show.Instance.Stagehands
        Dim messenger = hands.AddNewMessenger()
        ' Auto-reconnect is set on a messenger, an OSC stagehand and a group, and the group also
        ' gets an address.
        messenger.Connection.IsAutoReconnect = True
        Dim osc = hands.AddNewOSCStagehand()
        osc.Connection.IsAutoReconnect = True
        Dim group = hands.AddNewMotorGroup(False)
        group.AddMotorFromShowToGroup(hands.AddNewMotor())
        group.Connection.Address = "127.0.0.1"
        group.Connection.IsAutoReconnect = True
        Dim file = Path.Combine(_dir, "Show.avs")
        Call New Disk(file, Show.Instance).Save()
        Show.Instance.ClearShow()

        Dim opened = New Disk(file, Show.Instance).Load()

        Assert.True(opened.Stagehands.OfType(Of Messenger).Single().Connection.IsAutoReconnect)
        Assert.True(opened.Stagehands.OfType(Of OSCStagehand).Single().Connection.IsAutoReconnect)
        Dim g = opened.Stagehands.OfType(Of MotorGroup).Single()
        Assert.Equal("127.0.0.1", g.Connection.Address)
        Assert.True(g.Connection.IsAutoReconnect)
    End Sub

    <Fact>
    Public Sub OldShowOpenedAsNewIsSavedUnderTheNameTheDiskGives()
        Dim old = Path.Combine(_dir, "Old.avs")
        Call <show><version>2</version></show>.Save(old)
        Dim disk As New Disk(old, Show.Instance)
        disk.LoadNewFromShow(New List(Of ISettings) From {New Disk.EmptySettings})

        ' Save with no path writes to the FileName that the disk holds after LoadNewFromShow.
        disk.Save()

        ' The file name doubles as the failure message, showing where the save was expected.
        Assert.True(IO.File.Exists(disk.FileName), disk.FileName)
    End Sub

End Class
