Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements

''' <summary>
''' Tests on Show.Instance: each starts from an empty, simulating show that listens on 127.0.0.1,
''' and clears the show at the end. The shared steps build motors and cues as the program does.
''' </summary>
Public MustInherit Class ShowTestBase
    Implements IDisposable

    Protected Sub New()
        Show.Instance.ClearShow()
        Show.Instance.CueSelectionManager.IsSimulating = True
        Show.Instance.SpikemarkIPAddr = "127.0.0.1"
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Show.Instance.ClearShow()
    End Sub

    ''' <summary>
    ''' Polls the condition every 20 ms until it holds or the time is up.
    ''' </summary>
    Protected Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 15) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do Until condition()
            If sw.Elapsed.TotalSeconds > seconds Then Return False
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' A motor added to the show, connected and idle, with soft limits far apart.
    ''' </summary>
    Protected Shared Function NewIdleMotor() As Motor
        Dim m = Show.Instance.Stagehands.AddNewMotor()
        m.Position.MaxForward = 100000
        m.Position.MinReverse = -100000
        Assert.True(WaitFor(Function() m.IsIdle AndAlso m.Connection.Status = ConnectionState.Connected), $"state {m.State.StateName}")
        Return m
    End Function

    ''' <summary>
    ''' A motor set up as the motor settings would: 1000 encoder counts a unit, 10 units of travel.
    ''' </summary>
    Protected Shared Function AddMotor() As Motor
        Dim motor = Show.Instance.Stagehands.AddNewMotor()
        motor.Position.Scale = 1000
        motor.Position.MaxForward = 10
        Return motor
    End Function

    ''' <summary>
    ''' Adds a cue the way AddCueCommand does and, as the cue editor does, a playback go trigger
    ''' whose sequence's first step moves the motor.
    ''' </summary>
    Protected Shared Function AddMoveCue(pb As Playback, motor As Motor, target As Double, Optional speed As Double = 0) As Cue
        Dim cue As New Cue(Show.Instance.Cues.GetNextNewValidID)
        Show.Instance.Cues.InsertOrdered(cue)
        AddMove(DirectCast(cue.AddNewPlaybackGoTrigger(pb).Executee, Sequence).AddNewSequenceStep(), motor, target, speed)
        Return cue
    End Function

    Protected Shared Function AddMove(stp As SequenceStep, motor As Motor, target As Double, Optional speed As Double = 0) As MotorMovement
        Dim move = stp.AddNewMotorMovement(motor)
        move.Position = New Spikes.Spike(target)
        If speed > 0 Then
            move.Speed = speed
            move.Acceleration = speed * 2
        End If
        Return move
    End Function

    ''' <summary>
    ''' A soft stop only stops a move with more time left than the stop takes: the cue countdown
    ''' (every 500 ms) must have timed the running move.
    ''' </summary>
    Protected Shared Sub WaitUntilUnderWay(cue As Cue, motor As Motor)
        Dim move = cue.GetChildrenOfType(Of MotorMovement)().First()
        Assert.True(WaitFor(Function() motor.Position.Value > 0.5 AndAlso move.TimeRemaining > 0))
    End Sub

    ''' <summary>
    ''' A move ends once the motor is inside its target window.
    ''' </summary>
    Protected Shared Function IsAt(motor As Motor, target As Double) As Boolean
        Return Math.Abs(motor.Position.Value - target) <= motor.Position.Tolerance
    End Function

End Class
