Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements

''' <summary>
''' Every test here changes the single Show.Instance, so the class joins the "Show" collection,
''' whose tests xUnit runs one at a time and never in parallel.
''' </summary>
<Collection("Show")>
Public Class CueTests
    Inherits ShowTestBase

    <Fact>
    Public Sub CueWithMotorMovementLoadsAndRunsToCompletion()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue = AddMoveCue(pb, motor, 2)

        ' Loading alone puts the cue in the loaded state. Only pb.Go starts it on the playback it
        ' was added to.
        Show.Instance.PlaybackManager.LoadCue(cue)
        Assert.Equal(MovementStateEnum.loaded, cue.Status)
        pb.Go()

        ' The failure message reports the cue status, the motor state and the position, so a
        ' timeout shows whether the cue stalled or the motor stopped short.
        Assert.True(WaitFor(Function() cue.Status = MovementStateEnum.complete), $"cue {cue.Status}, motor {motor.State} at {motor.Position.Value}")
        Assert.True(IsAt(motor, 2), $"motor at {motor.Position.Value}")
    End Sub

    ''' <summary>
    ''' Loads and runs a cue that moves the motor slowly to 8, until the move is under way.
    ''' </summary>
    Private Shared Function StartSlowMoveCue(pb As Playback, motor As Motor) As Cue
        Dim cue = AddMoveCue(pb, motor, 8, 2)
        Show.Instance.PlaybackManager.LoadCue(cue)
        pb.Go()
        ' Waiting until the move is under way means the stop and clear tests act on a running
        ' motor, not on a cue that has not yet started.
        WaitUntilUnderWay(cue, motor)
        Return cue
    End Function

    <Fact>
    Public Sub SoftStopOfRunningCueStopsItsMotors()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue = StartSlowMoveCue(pb, motor)

        pb.SoftStop()

        Dim stoppedAt As Double = -1
        ' The motor counts as stopped when two position reads 150 ms apart are equal. stoppedAt
        ' keeps the last read for the check below.
        Assert.True(WaitFor(Function()
                                Dim before = motor.Position.Value
                                Threading.Thread.Sleep(150)
                                stoppedAt = motor.Position.Value
                                Return before = stoppedAt
                            End Function), "motor never stopped")
        ' Stopping below 7 shows the soft stop cut the move short of its target of 8.
        Assert.True(stoppedAt < 7, $"motor ran on to {stoppedAt}")
        Assert.False(cue.State.IsRunning, $"cue {cue.Status}")
    End Sub

    <Fact>
    Public Sub ClearingTheCuesSoftStopsARunningCue()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue = StartSlowMoveCue(pb, motor)

        Show.Instance.Cues.Clear()

        ' Clearing the show's cues must soft stop the running cue, so the wait requires both a cue
        ' that is no longer running and a motor speed of zero.
        Assert.True(WaitFor(Function() Not cue.State.IsRunning AndAlso motor.Speed.Value = 0), $"cue {cue.Status}")
        Assert.True(motor.Position.Value < 7, $"motor ran on to {motor.Position.Value}")
    End Sub

    <Fact>
    Public Sub StoppedCueFaultsUntilItsMotorRestsThenRunsAgain()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue = StartSlowMoveCue(pb, motor)
        pb.SoftStop()

        ' Reloading right after the soft stop faults the cue while its motor is still soft
        ' stopping. Once the motor leaves that state, the same cue loads and runs on to 8.
        Show.Instance.PlaybackManager.LoadCue(cue)
        Assert.Equal(MovementStateEnum.faulted, cue.Status)
        Assert.True(WaitFor(Function() Not motor.IsSoftStoppingState), $"motor {motor.State}")
        Show.Instance.PlaybackManager.LoadCue(cue)
        pb.Go()

        Assert.True(WaitFor(Function() cue.State.IsComplete), $"cue {cue.Status}")
        Assert.True(IsAt(motor, 8), $"motor at {motor.Position.Value}")
    End Sub

    ''' <summary>
    ''' As the quick cue panel's load command does, for the selected motor.
    ''' </summary>
    <Fact>
    Public Sub QuickCueMovesMotor()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        ' The stagehand list holds only this motor, standing for the panel's selection. Position 3
        ' is the target the go must reach.
        Dim manager As New QuickCueManager(New IdentityStagehandList({motor}, Show.Instance.Stagehands))
        manager.Position = 3

        manager.LoadToPlayback(pb, Show.Instance.PlaybackManager)
        pb.Go()

        Assert.True(WaitFor(Function() IsAt(motor, 3)), $"motor {motor.State} at {motor.Position.Value}")
        ' Both conditions are required, so a motor that reaches 3 while the quick cue never
        ' reports complete still fails.
        Assert.True(WaitFor(Function() manager.State.IsComplete), $"quick cue {manager.State}")
    End Sub

    ''' <summary>
    ''' As the quick cue panel does: Load on the chosen playback leaves the step loaded, so its
    ''' Unload and Run commands are offered and act on it.
    ''' </summary>
    <Fact>
    Public Sub QuickCuePanelUnloadsAndRunsWhatItLoaded()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim manager As New QuickCueManager(New IdentityStagehandList({motor}, Show.Instance.Stagehands))
        manager.Position = 3

        manager.LoadToPlayback(pb, Show.Instance.PlaybackManager)
        Assert.True(manager.SequenceStep.State.IsLoaded, $"quick cue {manager.State}")
        manager.Unload()
        ' The step must be idle again before the second LoadToPlayback, so the reload starts from
        ' the same state as the first load.
        Assert.True(WaitFor(Function() manager.SequenceStep.State.IsIdle), $"quick cue {manager.State}")
        manager.LoadToPlayback(pb, Show.Instance.PlaybackManager)
        Assert.True(manager.SequenceStep.State.IsLoaded, $"quick cue {manager.State}")
        ' Go is sent to the manager, not the playback, and must run the step it loaded.
        manager.Go()

        Assert.True(WaitFor(Function() IsAt(motor, 3)), $"motor {motor.State} at {motor.Position.Value}")
    End Sub

    ''' <summary>
    ''' As the restore cue window does: the restore command's moves (the cue's final moves), copied
    ''' by RestoreCueControlVM into one step of a new cue loaded on the chosen playback.
    ''' </summary>
    <Fact>
    Public Sub RestoreCuePutsItsMotorsBackAndLeavesTheCueAsItWas()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim restored = AddMoveCue(pb, motor, 3)
        Dim later = AddMoveCue(pb, motor, 7)
        Show.Instance.PlaybackManager.LoadCue(restored)
        pb.Go()
        Assert.True(WaitFor(Function() restored.State.IsComplete), $"cue {restored.Status}")
        ' The second go runs the cue to 7, leaving the motor away from the position 3 that the
        ' restore must bring back.
        pb.Go()
        Assert.True(WaitFor(Function() later.State.IsComplete AndAlso IsAt(motor, 7)), $"motor at {motor.Position.Value}")
        ' GetFinalMovements is indexed by motor. The entry for this motor is the source whose
        ' position, 3, the restore copies.
        Dim source = restored.GetFinalMovements()(motor)

        ' The copy is a new MotorMovement on the same motor. This is what lets the last asserts
        ' require the source to remain the same object, still at 3.
        Dim copy As New MotorMovement(motor)
        copy.CopyFrom(source)
        Dim restoreCue As New Cue(0)
        ' The new cue gets a playback-go trigger on pb whose executee is a Sequence. One new step
        ' of that Sequence receives the copy.
        Dim stp = DirectCast(restoreCue.AddNewPlaybackGoTrigger(pb).Executee, Sequence).AddNewSequenceStep()
        ' Executor is Nothing while the copy joins the step's children, and is set to the step
        ' only once the copy is there.
        copy.Executor = Nothing
        stp.Children.Add(copy)
        copy.Executor = stp
        Show.Instance.PlaybackManager.LoadCue(restoreCue)
        pb.Go()

        Assert.True(WaitFor(Function() restoreCue.State.IsComplete), $"restore cue {restoreCue.Status}")
        Assert.True(IsAt(motor, 3), $"motor at {motor.Position.Value}")
        ' The original cue still holds the same movement object at position 3, so the restore
        ' neither replaced nor changed it.
        Assert.Same(source, restored.GetFinalMovements()(motor))
        Assert.Equal(3.0, source.Position.Value)
    End Sub

    <Fact>
    Public Sub CueNumbersKeepTheCuesOrderedAndLinked()
        Dim cues = Show.Instance.Cues
        Dim c3 As New Cue(3), c1 As New Cue(1), c2 As New Cue(2)
        ' InsertOrdered places each cue by its number, whatever order the cues are inserted in.
        cues.InsertOrdered(c3)
        cues.InsertOrdered(c1)
        cues.InsertOrdered(c2)
        Assert.Equal({c1, c2, c3}, cues.ToArray())
        ' The ends link to themselves: the first cue's PreviousCue is itself and the last cue's
        ' NextCue is itself.
        Assert.Same(c1, c1.PreviousCue)
        Assert.Same(c2, c1.NextCue)
        Assert.Same(c3, c3.NextCue)
        ' A second cue numbered 2 throws InvalidOperationException, so cue numbers stay unique in
        ' the list.
        Assert.Throws(Of InvalidOperationException)(Sub() cues.InsertOrdered(New Cue(2)))

        ' Giving c2 the number 3, which c3 already holds, is refused and c2 keeps 2. Giving c1 the
        ' number 5 moves it to the end and relinks all three cues.
        c2.CueNumber = 3
        Assert.Equal(2.0, c2.CueNumber)
        c1.CueNumber = 5

        Assert.Equal({c2, c3, c1}, cues.ToArray())
        Assert.Same(c2, c2.PreviousCue)
        Assert.Same(c1, c3.NextCue)
        Assert.Same(c1, c1.NextCue)
        ' With 5 as the highest number in use, GetNextNewValidID gives 6.
        Assert.Equal(6.0, cues.GetNextNewValidID)
    End Sub

    <Fact>
    Public Sub MovedAndReplacedCuesAreRelinked()
        Dim cues = Show.Instance.Cues
        Dim c1 As New Cue(1), c2 As New Cue(2), c3 As New Cue(3), c4 As New Cue(4)
        cues.InsertOrdered(c1)
        cues.InsertOrdered(c2)
        cues.InsertOrdered(c3)

        Dim moves As New List(Of Specialized.NotifyCollectionChangedEventArgs)
        Dim record As Specialized.NotifyCollectionChangedEventHandler = Sub(sender, e) moves.Add(e)
        AddHandler cues.CollectionChanged, record
        Try
            ' Moving c3 from index 2 to index 0 raises exactly one CollectionChanged, with old
            ' index 2. The handler is removed in Finally so later tests on the shared list do not
            ' record into it.
            cues.Move(0, c3)
        Finally
            RemoveHandler cues.CollectionChanged, record
        End Try
        Assert.Equal(2, moves.Single().OldStartingIndex)
        Assert.Equal({c3, c1, c2}, cues.ToArray())
        Assert.Same(c3, c3.PreviousCue)
        Assert.Same(c1, c3.NextCue)
        Assert.Same(c2, c2.NextCue)

        ' IsDirty is cleared first so the check below shows that replacing c1 at index 1 with c4
        ' marks the list dirty, and also relinks the neighbours to c4.
        cues.IsDirty = False
        cues.Item(1) = c4
        Assert.Equal({c3, c4, c2}, cues.ToArray())
        Assert.Same(c4, c3.NextCue)
        Assert.Same(c4, c2.PreviousCue)
        Assert.True(cues.IsDirty)
        ' Giving c4 the number 5 moves it to the end, while the moved c3 stays ahead of c2.
        c4.CueNumber = 5
        Assert.Equal({c3, c2, c4}, cues.ToArray())
    End Sub

    <Fact>
    Public Sub RemovingACueRetimesTheMovesThatFollowedIt()
        Dim motor = AddMotor(), other = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        AddMoveCue(pb, motor, 2, 1)
        Dim removed = AddMoveCue(pb, motor, 5, 1)
        AddMoveCue(pb, other, 1, 1)
        ' The last cue moves the motor from 5 to 9. Removing the cue that took it to 5 must raise
        ' a TotalTime change on this movement, now preceded by the move to 2.
        Dim last = AddMoveCue(pb, motor, 9, 1).GetChildrenOfType(Of MotorMovement)().Single()
        Dim retimed As Boolean
        AddHandler last.PropertyChanged, Sub(sender, e) If e.PropertyName = "TotalTime" Then retimed = True

        Show.Instance.Cues.Remove(removed)
        Assert.True(retimed)
    End Sub

    <Fact>
    Public Sub UnloadedCueDisarmsItsPlaybackAndAnEmptyCueNeverLoads()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue = AddMoveCue(pb, motor, 2)
        ' GetNextNewValidID gives the empty cue a number not in use. The cue gets no movements, so
        ' it has nothing to load.
        Dim empty As New Cue(Show.Instance.Cues.GetNextNewValidID)
        Show.Instance.Cues.InsertOrdered(empty)
        Show.Instance.PlaybackManager.LoadCue(cue)
        Assert.Same(cue, pb.LoadedCue)

        Show.Instance.PlaybackManager.UnloadCue()
        Assert.Equal(MovementStateEnum.unloaded, cue.Status)
        Assert.Null(pb.LoadedCue)
        ' With the cue unloaded, the playback's go moves nothing: 300 ms later the motor is still
        ' at 0.
        pb.Go()
        Threading.Thread.Sleep(300)
        Assert.Equal(0.0, motor.Position.Value)

        Show.Instance.PlaybackManager.LoadCue(empty)
        ' A cue without movements stays unloaded when asked to load.
        Assert.Equal(MovementStateEnum.unloaded, empty.Status)
    End Sub

    ''' <summary>
    ''' Setting a link in the show's list replaces the one there: only the new link's child runs
    ''' when the parent completes.
    ''' </summary>
    <Fact>
    Public Sub ReplacedLinkNoLongerRunsItsChild()
        Dim lead = AddMotor(), first = AddMotor(), second = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim parent = AddMoveCue(pb, lead, 2)
        Dim newChild = AddMoveCue(pb, second, 3)
        Dim oldChild = AddMoveCue(pb, first, 3)
        Show.Instance.Links.Add(New CueLinks.CompletionCueLink(parent, oldChild))
        ' Item(0) replaces the link to oldChild. After newChild completes, a 300 ms wait gives any
        ' old link that is still attached time to move the first motor, which must stay at 0.
        Show.Instance.Links.Item(0) = New CueLinks.CompletionCueLink(parent, newChild)
        Show.Instance.PlaybackManager.LoadCue(parent)

        pb.Go()

        Assert.True(WaitFor(Function() newChild.State.IsComplete), $"new child {newChild.Status}")
        Threading.Thread.Sleep(300)
        Assert.Equal(0.0, first.Position.Value)
    End Sub

    ''' <summary>
    ''' A cue loaded from a step of another cue, then the quick move on the same playback: the go
    ''' moves the quick cue's motor and not the step's.
    ''' </summary>
    <Fact>
    Public Sub QuickCueLoadedAfterAStepMovesToPosition()
        Dim motor = AddMotor(), other = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim stp = AddMoveCue(pb, other, 5).GetChildrenOfType(Of SequenceStep)().First()
        Dim manager As New QuickCueManager(New IdentityStagehandList({motor}, Show.Instance.Stagehands))
        manager.Position = 3
        ' The step of a cue moving the other motor to 5 is loaded first. The quick cue loaded next
        ' on the same playback replaces it, so the go moves only this motor to 3.
        manager.LoadStepToPlayback(pb, Show.Instance.PlaybackManager, stp)

        manager.LoadToPlayback(pb, Show.Instance.PlaybackManager)
        pb.Go()

        Assert.True(WaitFor(Function() IsAt(motor, 3)), $"motor {motor.State} at {motor.Position.Value}")
        Assert.Equal(0.0, other.Position.Value)
    End Sub

    ''' <summary>
    ''' A new quick cue for one motor of a group, made while the old one is loaded: the group's
    ''' other motor is kept out while the new one is loaded and given back at unload.
    ''' </summary>
    <Fact>
    Public Sub NewQuickCueForPartOfAGroupKeepsTheOtherMotorOutWhileLoaded()
        Dim a = NewIdleMotor(), b = NewIdleMotor()
        Dim group = Show.Instance.Stagehands.AddNewMotorGroup(False)
        group.AddMotorFromShowToGroup(a)
        group.AddMotorFromShowToGroup(b)
        Assert.True(WaitFor(Function() group.State.IsIdle), $"group {group.State.StateName}")
        Dim oldManager As New QuickCueManager(New IdentityStagehandList({a}, Show.Instance.Stagehands))
        ' Loading the old quick cue for motor a alone makes b inactive, even though the two motors
        ' share a group.
        oldManager.Load()
        Assert.False(b.Active)

        ' The new manager is built while the old one is still loaded and is passed that old
        ' manager. b must stay inactive while the new cue is loaded and become active again at its
        ' Unload.
        Dim manager As New QuickCueManager(New IdentityStagehandList({a}, Show.Instance.Stagehands), oldManager)
        manager.Load()

        Assert.False(b.Active)
        manager.Unload()
        Assert.True(b.Active)
    End Sub

    ''' <summary>
    ''' As the link editor does when the parent is changed: the new parent's run arms the position
    ''' link.
    ''' </summary>
    <Fact>
    Public Sub PositionLinkArmsWhenItsNewParentRuns()
        Dim lead = AddMotor(), watched = AddMotor(), follower = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim first = AddMoveCue(pb, lead, 1)
        Dim child = AddMoveCue(pb, follower, 3)
        Dim parent = AddMoveCue(pb, lead, 2)
        Dim link As New CueLinks.MotorPositionCueLink(first, child, watched)
        Show.Instance.Links.Add(link)
        ' The link is created with first as its parent, then moved to parent through ParentCue.
        ' Running parent must then arm the link to Loaded; the watched motor is never moved.
        link.ParentCue = parent
        Show.Instance.PlaybackManager.LoadCue(parent)

        pb.Go()

        Assert.True(WaitFor(Function() parent.State.IsComplete), $"parent {parent.Status}")
        Assert.Equal(CueLinks.CueLinkStatus.Loaded, link.LinkStatus)
    End Sub

    ''' <summary>
    ''' Links taken out of the show no longer follow the global link switch or their parent's run.
    ''' </summary>
    <Fact>
    Public Sub RemovedLinksStayIdle()
        Dim lead = AddMotor(), follower = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim parent = AddMoveCue(pb, lead, 2)
        Dim child = AddMoveCue(pb, follower, 3)
        Dim completion As New CueLinks.CompletionCueLink(parent, child)
        Dim input As New CueLinks.InputCueLink(parent, child, Nothing)
        Show.Instance.Links.Add(completion)
        ' Each link is added and at once removed, so when the checks below run, neither is in the
        ' show's list any more.
        Show.Instance.Links.Remove(completion)
        Show.Instance.Links.Add(input)
        Show.Instance.Links.Remove(input)

        Try
            ' Turning every link off leaves the removed completion link Idle. The switch is
            ' restored in Finally for later tests on the shared singleton.
            CueLinks.SharedGlobalCueLink.Instance.AllLinksEnabled = False
            Assert.Equal(CueLinks.CueLinkStatus.Idle, completion.LinkStatus)
        Finally
            CueLinks.SharedGlobalCueLink.Instance.AllLinksEnabled = True
        End Try
        Show.Instance.PlaybackManager.LoadCue(parent)
        pb.Go()
        Assert.True(WaitFor(Function() parent.State.IsComplete), $"parent {parent.Status}")
        ' Running the former parent to completion leaves the removed input link Idle as well.
        Assert.Equal(CueLinks.CueLinkStatus.Idle, input.LinkStatus)
    End Sub

    ''' <summary>
    ''' The start as the program makes it: Application_Startup loads the machine library, then
    ''' LoadZENLETIXDefaultShow in App.xaml.vb builds the show, call for call, on the path the
    ''' default library takes (it holds "Pushstick V2").
    ''' </summary>
    <Fact>
    Public Sub DefaultShowCanBeBuilt()
        MachineLibrary.MachineLibrary.Instance.LoadDefaultLibrary()
        ' Takes the motor of the first library item named "Pushstick V2", matched ignoring case,
        ' and then sets its name to exactly that string.
        Dim push As Motor = MachineLibrary.MachineLibrary.Instance.Items.Where(Function(item) item.Name.Equals("Pushstick V2", StringComparison.OrdinalIgnoreCase)).Select(Function(item) item.Motor).First
        push.Name = "Pushstick V2"
        Show.Instance.Stagehands.Add(push)
        ' The new motor follows the simulation setting the show currently has.
        push.IsSimulating = Show.Instance.CueSelectionManager.IsSimulating
        Dim cue As New Cue(1)
        cue.Description = "First cue"
        Show.Instance.Cues.InsertOrdered(cue)
        For i = 1 To 4
            Show.Instance.PlaybackManager.AddPlayback()
        Next
        ' The list holds only the cue just inserted, so First selects it.
        Show.Instance.CueSelectionManager.SelectedCue = Show.Instance.Cues.First
        Show.Instance.NewShowstopper()

        Assert.Same(push, Show.Instance.Stagehands.OfType(Of Motor).Single())
        Assert.Same(cue, Show.Instance.CueSelectionManager.SelectedCue)
        ' The four playbacks added above are numbered 1 to 4 in the order they were added.
        Assert.Equal({1, 2, 3, 4}, Show.Instance.Playbacks.Select(Function(pb) pb.Number))
        Assert.NotNull(Show.Instance.Showstopper)
    End Sub

End Class
