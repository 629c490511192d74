Imports Xunit
Imports Zenletix.SpikemarkCore

<Collection("Show")>
Public Class PlaybackTests
    Inherits ShowTestBase

    ''' <summary>
    ''' Every test in the "Show" collection shares Show.Instance, so the hold-to-run flags a test
    ''' sets are put back to False before the base cleanup; a later test would otherwise start with
    ''' them still set.
    ''' </summary>
    Public Overrides Sub Dispose()
        Show.Instance.PlaybackManager.ShouldEnforcePlaybackHTR = False
        Show.Instance.PlaybackManager.IsHTR = False
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub GoRunsLoadedCueAndNextGoTheNextCue()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim first = AddMoveCue(pb, motor, 2)
        Dim second = AddMoveCue(pb, motor, 4)
        ' Only the first cue is loaded; the second is reached by completing the first, not by
        ' loading it.
        Show.Instance.PlaybackManager.LoadCue(first)

        pb.Go()
        ' The second Go is sent only once the first cue is complete, so it checks that completion
        ' left the second cue loaded on the playback.
        Assert.True(WaitFor(Function() first.State.IsComplete), $"first {first.Status}")
        pb.Go()

        Assert.True(WaitFor(Function() second.State.IsComplete), $"second {second.Status}")
        ' 4 is the second cue's target, so the motor ending there shows the second move ran after
        ' the first.
        Assert.True(IsAt(motor, 4), $"motor at {motor.Position.Value}")
    End Sub

    <Fact>
    Public Sub NextCueWaitsForEveryPlaybackOfTheCurrentCue()
        Dim lead = AddMotor(), other = AddMotor()
        Dim pb1 = Show.Instance.PlaybackManager.AddPlayback()
        Dim pb2 = Show.Instance.PlaybackManager.AddPlayback()
        Dim first = AddMoveCue(pb1, lead, 2)
        ' The first cue also gets a go trigger on pb2 with its own step moving the other motor, so
        ' one cue spans two playbacks.
        AddMove(DirectCast(first.AddNewPlaybackGoTrigger(pb2).Executee, Sequence).AddNewSequenceStep(), other, 2)
        Dim second = AddMoveCue(pb1, lead, 4)
        Show.Instance.PlaybackManager.LoadCue(first)

        pb1.Go()
        Assert.True(WaitFor(Function() IsAt(lead, 2)))
        ' pb1's part is done but pb2's has not run, so the manager must still hold the first cue.
        Assert.Same(first, Show.Instance.PlaybackManager.CurrentCue)
        pb2.Go()

        Assert.True(WaitFor(Function() IsAt(other, 2)))
        ' Only after pb2's part ends does the manager move on, and it loads the second cue back on
        ' pb1, where that cue's trigger is.
        Assert.Same(second, Show.Instance.PlaybackManager.CurrentCue)
        Assert.Same(second, pb1.LoadedCue)
    End Sub

    <Fact>
    Public Sub LoadingAnotherCueRearmsThePlayback()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim first = AddMoveCue(pb, motor, 2)
        Dim second = AddMoveCue(pb, motor, 4)
        Show.Instance.PlaybackManager.LoadCue(first)
        ' The second cue is loaded while the first is loaded and not yet run, so the single Go
        ' below must run the second.
        Show.Instance.PlaybackManager.LoadCue(second)

        pb.Go()

        Assert.True(WaitFor(Function() second.State.IsComplete), $"second {second.Status}")
        Assert.True(IsAt(motor, 4), $"motor at {motor.Position.Value}")
        ' The first cue, replaced before it ran, is left unloaded rather than complete.
        Assert.Equal(MovementStateEnum.unloaded, first.Status)
    End Sub

    ''' <summary>
    ''' As the cue list does when the operator loads a later cue: the cue between stays unloaded.
    ''' </summary>
    <Fact>
    Public Sub LoadingALaterCueLeavesTheCueBetweenUnloaded()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim first = AddMoveCue(pb, motor, 2)
        Dim between = AddMoveCue(pb, motor, 4)
        Dim later = AddMoveCue(pb, motor, 6)
        Show.Instance.PlaybackManager.LoadCue(first)

        ' Loading jumps from the first cue straight to the third, so the middle one is never
        ' loaded.
        Show.Instance.PlaybackManager.LoadCue(later)

        Assert.Same(later, Show.Instance.PlaybackManager.CurrentCue)
        Assert.Equal(MovementStateEnum.unloaded, between.Status)
    End Sub

    ''' <summary>
    ''' As the quick cue panel does when the operator picks another playback: the quick move loaded
    ''' there runs on its go.
    ''' </summary>
    <Fact>
    Public Sub QuickCueLoadedOnAnotherPlaybackRunsThere()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim pb2 = Show.Instance.PlaybackManager.AddPlayback()
        Dim manager As New QuickCueManager(New IdentityStagehandList({motor}, Show.Instance.Stagehands))
        manager.Position = 3
        ' The quick move is loaded on pb first, then again on pb2; only pb2 gets a Go, so the move
        ' must follow the second load.
        manager.LoadToPlayback(pb, Show.Instance.PlaybackManager)

        manager.LoadToPlayback(pb2, Show.Instance.PlaybackManager)
        pb2.Go()

        Assert.True(WaitFor(Function() IsAt(motor, 3)), $"motor {motor.State} at {motor.Position.Value}")
    End Sub

    <Fact>
    Public Sub GoWaitsForHoldToRunWhenEnforced()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue = AddMoveCue(pb, motor, 2)
        ' Enforcement is set before loading and IsHTR is still False, so the first Go below must
        ' do nothing.
        Show.Instance.PlaybackManager.ShouldEnforcePlaybackHTR = True
        Show.Instance.PlaybackManager.LoadCue(cue)

        pb.Go()
        ' After 300 ms with the motor still at 0.0, the held Go has not started the move.
        Threading.Thread.Sleep(300)
        Assert.Equal(0.0, motor.Position.Value)
        Show.Instance.PlaybackManager.IsHTR = True
        ' A fresh Go is sent once hold-to-run is on; the test does not count on the first Go being
        ' kept.
        pb.Go()

        Assert.True(WaitFor(Function() cue.State.IsComplete), $"cue {cue.Status}")
    End Sub

    ''' <summary>
    ''' A step's playback update action, set as its editor does (playback 2, Speed 40), outlasts a
    ''' save and open of the show, and running the cue on playback 1 leaves playback 2 at speed 40.
    ''' </summary>
    <Fact>
    Public Sub PlaybackUpdateActionSetsTheOtherPlaybacksSpeed()
        Dim s = Show.Instance
        Dim pb1 = s.PlaybackManager.AddPlayback()
        Dim pb2 = s.PlaybackManager.AddPlayback()
        Dim cue As New Cue(s.Cues.GetNextNewValidID)
        s.Cues.InsertOrdered(cue)
        Dim action = DirectCast(cue.AddNewPlaybackGoTrigger(pb1).Executee, Sequence).AddNewSequenceStep().AddNewPlaybackAction()
        ' Checks that "Speed" is one of the action's property names before SetProperty uses it by
        ' name.
        Assert.Contains("Speed", action.ActionableList.ActionableNames)
        action.TargetPlayback = pb2
        action.SetProperty("Speed", 40)
        ' A GUID in the file name keeps runs from clashing over the temp file.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), $"spikemark-{Guid.NewGuid():N}.avs")
        Call New Persistence.Disk(file, s).Save()
        ' The show is cleared before loading, so the cue and action checked below can only come
        ' from the file.
        s.ClearShow()
        Dim opened = New Persistence.Disk(file, s).Load()
        IO.File.Delete(file)

        Dim c = opened.Cues.Single()
        opened.PlaybackManager.LoadCue(c)
        ' pb1 and pb2 were added in that order, so playback 1 runs the cue and playback 2 is the
        ' action's target.
        opened.PlaybackManager.GetPlaybackByNumber(1).Go()

        Assert.True(WaitFor(Function() c.Status = MovementStateEnum.complete), $"cue {c.Status}")
        ' Speed 40 on playback 2 after a cue run on playback 1 shows the saved action kept both
        ' its target and its value.
        Assert.Equal(40, opened.PlaybackManager.GetPlaybackByNumber(2).Speed)
    End Sub

End Class
