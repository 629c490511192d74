Imports Xunit
Imports Zenletix.SpikemarkCore

<Collection("Show")>
Public Class PlaybackTests
    Inherits ShowTestBase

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
        Show.Instance.PlaybackManager.LoadCue(first)

        pb.Go()
        Assert.True(WaitFor(Function() first.State.IsComplete), $"first {first.Status}")
        pb.Go()

        Assert.True(WaitFor(Function() second.State.IsComplete), $"second {second.Status}")
        Assert.True(IsAt(motor, 4), $"motor at {motor.Position.Value}")
    End Sub

    <Fact>
    Public Sub NextCueWaitsForEveryPlaybackOfTheCurrentCue()
        Dim lead = AddMotor(), other = AddMotor()
        Dim pb1 = Show.Instance.PlaybackManager.AddPlayback()
        Dim pb2 = Show.Instance.PlaybackManager.AddPlayback()
        Dim first = AddMoveCue(pb1, lead, 2)
        AddMove(DirectCast(first.AddNewPlaybackGoTrigger(pb2).Executee, Sequence).AddNewSequenceStep(), other, 2)
        Dim second = AddMoveCue(pb1, lead, 4)
        Show.Instance.PlaybackManager.LoadCue(first)

        pb1.Go()
        Assert.True(WaitFor(Function() IsAt(lead, 2)))
        Assert.Same(first, Show.Instance.PlaybackManager.CurrentCue)
        pb2.Go()

        Assert.True(WaitFor(Function() IsAt(other, 2)))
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
        Show.Instance.PlaybackManager.LoadCue(second)

        pb.Go()

        Assert.True(WaitFor(Function() second.State.IsComplete), $"second {second.Status}")
        Assert.True(IsAt(motor, 4), $"motor at {motor.Position.Value}")
        Assert.Equal(MovementStateEnum.unloaded, first.Status)
    End Sub

    <Fact>
    Public Sub GoWaitsForHoldToRunWhenEnforced()
        Dim motor = AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim cue = AddMoveCue(pb, motor, 2)
        Show.Instance.PlaybackManager.ShouldEnforcePlaybackHTR = True
        Show.Instance.PlaybackManager.LoadCue(cue)

        pb.Go()
        Threading.Thread.Sleep(300)
        Assert.Equal(0.0, motor.Position.Value)
        Show.Instance.PlaybackManager.IsHTR = True
        pb.Go()

        Assert.True(WaitFor(Function() cue.State.IsComplete), $"cue {cue.Status}")
    End Sub

End Class
