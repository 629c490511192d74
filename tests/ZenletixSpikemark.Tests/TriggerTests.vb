Imports Xunit
Imports Zenletix.SpikemarkCore

''' <summary>
''' The "Show" collection keeps these tests from running in parallel with the other classes in that
''' collection, which matters because every test works on the one Show.Instance.
''' </summary>
<Collection("Show")>
Public Class TriggerTests
    Inherits ShowTestBase

    ''' <summary>
    ''' A cue on playback 1 whose first step moves the lead motor; the trigger under that step holds
    ''' a step that moves the follower.
    ''' </summary>
    Private Function FirstStep(lead As Motor, target As Double, speed As Double, ByRef pb As Playback, ByRef cue As Cue) As SequenceStep
        pb = Show.Instance.PlaybackManager.AddPlayback()
        cue = AddMoveCue(pb, lead, target, speed)
        ' Single fails unless the cue holds exactly one SequenceStep, so callers take the step
        ' here and add their triggers under it afterwards.
        Return cue.GetChildrenOfType(Of SequenceStep)().Single()
    End Function

    ''' <summary>
    ''' Where the lead motor stands when the follower starts to run (NaN until then).
    ''' </summary>
    Private Function LeadWhenFollowerStarts(lead As Motor, follower As Motor) As Func(Of Double)
        Dim leadAt As Double = Double.NaN
        ' The check runs on every PropertyChanged of the follower, so the value kept is the lead's
        ' position at the first notification where the follower reports running; the NaN test
        ' keeps later notifications from overwriting it.
        AddHandler follower.PropertyChanged, Sub(s, e) If Double.IsNaN(leadAt) AndAlso follower.State.IsRunning Then leadAt = lead.Position.Value
        Return Function() leadAt
    End Function

    <Fact>
    Public Sub PositionTriggerStartsItsStepWhenTheMotorPassesTheWatchPosition()
        ' AddMotor gives 1000 counts a unit and a forward limit of 10, so every target used below
        ' (2, 3, 4, 8) lies inside travel.
        Dim lead = AddMotor(), follower = AddMotor()
        Dim pb As Playback = Nothing, cue As Cue = Nothing
        ' The lead goes to 4 at speed 2 (acceleration 4 through AddMove), so it crosses the watch
        ' position 2 partway through its move.
        Dim trigger = FirstStep(lead, 4, 2, pb, cue).AddNewPositionTrigger(Nothing)
        trigger.Motor = lead
        trigger.WatchPosition = 2
        ' The follower's move goes into the step the trigger starts, not into the first step, so
        ' the follower stays still until the trigger fires.
        AddMove(DirectCast(trigger.Executee, SequenceStep), follower, 3)
        Dim leadAtStart = LeadWhenFollowerStarts(lead, follower)

        Show.Instance.PlaybackManager.LoadCue(cue)
        pb.Go()

        Assert.True(WaitFor(Function() cue.State.IsComplete), $"cue {cue.Status}")
        Assert.True(IsAt(follower, 3), $"follower at {follower.Position.Value}")
        ' The lead travels up from 0 to 4, so a recorded lead position of 2 or more shows the
        ' follower waited until the lead had passed the watch position.
        Assert.True(leadAtStart() >= 2, $"follower started with the lead at {leadAtStart()}")
    End Sub

    <Fact>
    Public Sub DelayTriggerStartsItsStepAfterTheDelay()
        Dim lead = AddMotor(), follower = AddMotor()
        Dim pb As Playback = Nothing, cue As Cue = Nothing
        ' A speed of 0 makes AddMove leave the move's speed and acceleration as they are.
        Dim trigger = FirstStep(lead, 2, 0, pb, cue).AddNewDelayTrigger()
        trigger.DelayMs = 400
        AddMove(DirectCast(trigger.Executee, SequenceStep), follower, 3)
        ' -1 means not started yet; the stopwatch starts just before Go, so the recorded time
        ' counts from the go rather than from setup.
        Dim sw As New Stopwatch, startedAfter As Long = -1
        AddHandler follower.PropertyChanged, Sub(s, e) If startedAfter < 0 AndAlso follower.State.IsRunning Then startedAfter = sw.ElapsedMilliseconds

        Show.Instance.PlaybackManager.LoadCue(cue)
        sw.Start()
        pb.Go()

        Assert.True(WaitFor(Function() cue.State.IsComplete), $"cue {cue.Status}")
        Assert.True(IsAt(follower, 3), $"follower at {follower.Position.Value}")
        Assert.True(startedAfter >= 400, $"follower started after {startedAfter} ms")
    End Sub

    <Fact>
    Public Sub PositionTriggerWatchesTheReverseDirectionToo()
        Dim lead = AddMotor(), follower = AddMotor()
        Dim pb As Playback = Nothing, cue As Cue = Nothing
        ' This cue carries no trigger; it only puts the lead at 4, above the watch position,
        ' before the return trip.
        FirstStep(lead, 4, 0, pb, cue)
        ' The second cue on the same playback brings the lead back from 4 to 0, crossing 2
        ' downward; the second Go below runs it.
        Dim back = AddMoveCue(pb, lead, 0, 2)
        Dim trigger = back.GetChildrenOfType(Of SequenceStep)().Single().AddNewPositionTrigger(Nothing)
        trigger.Motor = lead
        trigger.WatchPosition = 2
        AddMove(DirectCast(trigger.Executee, SequenceStep), follower, 3)
        Dim leadAtStart = LeadWhenFollowerStarts(lead, follower)
        Show.Instance.PlaybackManager.LoadCue(cue)
        pb.Go()
        Assert.True(WaitFor(Function() cue.State.IsComplete), $"cue {cue.Status}")

        pb.Go()

        Assert.True(WaitFor(Function() back.State.IsComplete), $"back {back.Status}")
        Assert.True(IsAt(follower, 3), $"follower at {follower.Position.Value}")
        ' On the way down, a recorded position of 2 or less shows the trigger fired on the reverse
        ' crossing and not when the lead set off from 4.
        Assert.True(leadAtStart() <= 2, $"follower started with the lead at {leadAtStart()}")
    End Sub

    ''' <summary>
    ''' As the completion trigger tool builds it, the trigger on step 1 watches step 1: the step it
    ''' holds moves the follower only once the lead has arrived.
    ''' </summary>
    <Fact>
    Public Sub CompletionTriggerStartsItsStepWhenTheStepBeforeArrives()
        Dim lead = AddMotor(), follower = AddMotor()
        Dim pb As Playback = Nothing, cue As Cue = Nothing
        Dim stepOne = FirstStep(lead, 4, 2, pb, cue)
        ' The trigger sits under stepOne and also watches stepOne, so the follower's step waits on
        ' the lead's own step.
        AddMove(DirectCast(stepOne.AddNewStateTrigger(stepOne).Executee, SequenceStep), follower, 3)
        Dim leadAtStart = LeadWhenFollowerStarts(lead, follower)
        Show.Instance.PlaybackManager.LoadCue(cue)

        pb.Go()

        Assert.True(WaitFor(Function() lead.Position.Value > 2), $"lead {lead.State}")
        ' With the lead past 2 of its 4 units its step is still running, so the follower must not
        ' have moved or started yet.
        Assert.True(follower.Position.Value = 0 AndAlso Double.IsNaN(leadAtStart()), $"follower at {follower.Position.Value} with the lead at {lead.Position.Value}")
        Assert.True(WaitFor(Function() cue.State.IsComplete), $"cue {cue.Status}")
        Assert.True(IsAt(follower, 3), $"follower at {follower.Position.Value}")
        ' Arrival means within tolerance of 4, so the follower can have started no earlier than 4
        ' minus the tolerance.
        Assert.True(leadAtStart() >= 4 - lead.Position.Tolerance, $"follower started with the lead at {leadAtStart()}")
    End Sub

    <Fact>
    Public Sub SoftStopCancelsAPendingDelay()
        Dim lead = AddMotor(), follower = AddMotor()
        Dim pb As Playback = Nothing, cue As Cue = Nothing
        Dim trigger = FirstStep(lead, 8, 2, pb, cue).AddNewDelayTrigger()
        trigger.DelayMs = 1000
        AddMove(DirectCast(trigger.Executee, SequenceStep), follower, 3)
        Show.Instance.PlaybackManager.LoadCue(cue)
        pb.Go()
        ' A moving lead shows the go took effect and the 1000 ms delay is pending, without waiting
        ' long enough for it to run out.
        Assert.True(WaitFor(Function() lead.Position.Value > 0), $"lead {lead.State}")

        pb.SoftStop()

        ' 1500 ms is longer than the delay, so a follower still at 0 shows the soft stop cancelled
        ' the delay rather than let it run.
        Threading.Thread.Sleep(1500)
        Assert.Equal(0.0, follower.Position.Value)
    End Sub

    ''' <summary>
    ''' As the link editor makes it: a time link to the cue that the parent's go loaded next runs
    ''' that cue after the delay, with no second go.
    ''' </summary>
    <Fact>
    Public Sub TimeLinkRunsTheCueLoadedNext()
        Dim lead = AddMotor(), follower = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim parent = AddMoveCue(pb, lead, 2)
        Dim child = AddMoveCue(pb, follower, 3)
        Dim link As New CueLinks.TimeCueLink(parent, child)
        Show.Instance.Links.Add(link)
        ' No second Go follows, so only the link, one second after the parent goes, can start the
        ' child.
        link.DelaySeconds = 1
        Show.Instance.PlaybackManager.LoadCue(parent)

        pb.Go()
        ' Go runs the parent and loads the next cue, which is the child the link points at.
        Assert.Same(child, pb.LoadedCue)

        Assert.True(WaitFor(Function() child.State.IsComplete), $"child {child.Status}, link {link.LinkStatus}")
        Assert.True(IsAt(follower, 3), $"follower at {follower.Position.Value}")
    End Sub

    ''' <summary>
    ''' A completion trigger watching a step of a cue on another playback that has run before:
    ''' loading that cue again resets the step, which does not fire the trigger; the step's next
    ''' arrival does.
    ''' </summary>
    <Fact>
    Public Sub CompletionTriggerWaitsForTheReloadedStepToArriveAgain()
        ' Each motor has its own role: other runs the watched cue on its own playback, while the
        ' trigger under the lead's step watches that cue's step.
        Dim lead = AddMotor(), other = AddMotor(), follower = AddMotor()
        Dim pb2 = Show.Instance.PlaybackManager.AddPlayback()
        Dim pb As Playback = Nothing, cue As Cue = Nothing
        Dim stepOne = FirstStep(lead, 8, 2, pb, cue)
        Dim watchedCue = AddMoveCue(pb2, other, 2)
        Dim watched = watchedCue.GetChildrenOfType(Of SequenceStep)().Single()
        AddMove(DirectCast(stepOne.AddNewStateTrigger(watched).Executee, SequenceStep), follower, 3)
        Show.Instance.PlaybackManager.LoadCue(watchedCue)
        pb2.Go()
        ' The watched step has arrived once already, before the cue holding the trigger starts.
        Assert.True(WaitFor(Function() watchedCue.State.IsComplete), $"watched {watchedCue.Status}")
        Show.Instance.PlaybackManager.LoadCue(cue)
        pb.Go()
        Assert.True(WaitFor(Function() lead.Position.Value > 0), $"lead {lead.State}")

        ' Reloading resets the watched step while the lead's move, and so the trigger, is still
        ' running.
        Show.Instance.PlaybackManager.LoadCue(watchedCue)

        Threading.Thread.Sleep(300)
        ' After 300 ms the follower must still be at 0: the reset alone does not fire the trigger.
        Assert.Equal(0.0, follower.Position.Value)
        ' Running the watched cue again makes its step arrive again, and that arrival must now
        ' start the follower.
        pb2.Go()
        Assert.True(WaitFor(Function() IsAt(follower, 3)), $"follower at {follower.Position.Value}")
    End Sub

End Class
