Imports Xunit
Imports Zenletix.SpikemarkCore

<Collection("Show")>
Public Class PlaybackTests
    Implements IDisposable

    Public Sub New()
        Show.Instance.ClearShow()
        Show.Instance.CueSelectionManager.IsSimulating = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Show.Instance.ClearShow()
    End Sub

    <Fact>
    Public Sub GoRunsLoadedCueAndNextGoTheNextCue()
        Dim motor = CueTests.AddMotor()
        Dim pb = Show.Instance.PlaybackManager.AddPlayback()
        Dim first = CueTests.AddMoveCue(pb, motor, 2)
        Dim second = CueTests.AddMoveCue(pb, motor, 4)
        Show.Instance.PlaybackManager.LoadCue(first)

        pb.Go()
        Assert.True(CueTests.WaitFor(Function() first.State.IsComplete), $"first {first.Status}")
        Assert.True(CueTests.IsAt(motor, 2), $"motor at {motor.Position.Value}")
        pb.Go()

        Assert.True(CueTests.WaitFor(Function() second.State.IsComplete), $"second {second.Status}")
        Assert.True(CueTests.IsAt(motor, 4), $"motor at {motor.Position.Value}")
    End Sub

End Class
