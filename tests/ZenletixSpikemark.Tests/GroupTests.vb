Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements

''' <summary>
''' Being in the "Show" collection makes xUnit run these tests one after another with the other
''' classes in that collection, never in parallel. Each test drives the single shared Show.Instance,
''' so parallel runs would see each other's stagehands.
''' </summary>
<Collection("Show")>
Public Class GroupTests
    Inherits ShowTestBase

    ''' <summary>
    ''' Two simulated motors put into a new group the way the group command does.
    ''' </summary>
    Private Shared Function NewGroupOfTwo() As MotorGroup
        Dim a = NewIdleMotor()
        Dim b = NewIdleMotor()
        ' False gives an unlocked group. The sorting test below makes a locked one with True and
        ' expects different selection results for its members.
        Dim group = Show.Instance.Stagehands.AddNewMotorGroup(False)
        ' Each motor leaves the show's top-level list and joins the group, as the membership test
        ' checks with DoesNotContain.
        group.AddMotorFromShowToGroup(a)
        group.AddMotorFromShowToGroup(b)
        ' Returning only once the group reports idle lets callers load a movement straight away.
        ' If the wait fails, the message names the state the group was stuck in.
        Assert.True(WaitFor(Function() group.State.IsIdle), $"group {group.State.StateName}")
        Return group
    End Function

    ''' <summary>
    ''' Loads and runs a group movement to the target as the move-to-position dialog does: the
    ''' first child's movement is edited and copied onto every child.
    ''' </summary>
    Private Shared Sub RunGroupTo(group As MotorGroup, target As Double)
        ' Only the first child movement is edited, as the dialog shows one set of fields; the loop
        ' below spreads that edit to the rest.
        Dim move As New GroupMovement(group, True)
        Dim edited = CType(move.Children(0), MotorMovement)
        edited.Position.Value = target
        ' Every child is copied from the edited one, including that child itself, so each motor
        ' gets the same target. With 2000, both motors must end at 2000.
        For Each child As MotorMovement In move.Children
            child.CopyFrom(edited)
        Next
        ' The run starts only after the group reports loaded. If loading never completes, the
        ' assertion fails with the state name.
        group.LoadMovement(move)
        Assert.True(WaitFor(Function() group.State.IsLoaded), $"group {group.State.StateName}")
        group.RunMovement(move)
    End Sub

    <Fact>
    Public Sub AGroupOfTwoSimulatedMotorsMovesBoth()
        Dim group = NewGroupOfTwo()
        RunGroupTo(group, 2000)
        Assert.True(WaitFor(Function() group.State.IsComplete), $"group {group.State.StateName}")
        ' Precision 0 makes Assert.Equal round both values to whole units, so a motor at 1999.7
        ' would still pass.
        Assert.All(group.Motors, Sub(m) Assert.Equal(2000, m.Position.Value, 0))
    End Sub

    <Fact>
    Public Sub SoftStopOfAGroupEndsBothMotorsShortOfTheTarget()
        Dim group = NewGroupOfTwo()
        ' A target of 50000 makes the stop come mid-move. The check below asks for less than
        ' 40000, leaving 10000 of margin short of the target.
        RunGroupTo(group, 50000)
        ' Both motors must report speed before the stop, so there is motion for the soft stop to
        ' end.
        Assert.True(WaitFor(Function() group.Motors.All(Function(m) m.Speed.Value > 0)), $"group {group.State.StateName}")
        group.SoftStop()
        Assert.True(WaitFor(Function() group.State.IsIdle AndAlso group.Motors.All(Function(m) m.IsIdle AndAlso m.Speed.Value = 0 AndAlso m.Position.Value < 40000)),
                    $"group {group.State.StateName} at {String.Join(", ", group.Motors.Select(Function(m) m.Position.Value))}")
    End Sub

    ''' <summary>
    ''' A soft stop while the next group movement waits loaded: the group reports stopping until
    ''' both motors have stopped, and the waiting movement no longer stands loaded.
    ''' </summary>
    <Fact>
    Public Sub SoftStopWithTheNextMovementLoadedWaitsForBothMotorsToStop()
        Dim group = NewGroupOfTwo()
        RunGroupTo(group, 50000)
        Assert.True(WaitFor(Function() group.Motors.All(Function(m) m.Speed.Value > 0)), $"group {group.State.StateName}")
        ' This second movement is loaded unedited. It only has to sit in the loaded slot while the
        ' first one still runs.
        Dim nextMove As New GroupMovement(group, True)
        group.LoadMovement(nextMove)
        ' The state name confirms that one movement runs while the other waits loaded before the
        ' stop is issued.
        Assert.True(WaitFor(Function() group.State.StateName = "GroupMoveRunningWithAnotherLoaded"), $"group {group.State.StateName}")
        group.SoftStop()
        ' This is checked at once after SoftStop: the group may not claim idle while any motor
        ' still has speed.
        Assert.False(group.State.IsIdle AndAlso group.Motors.Any(Function(m) m.Speed.Value > 0), $"group {group.State.StateName} while its motors still move")
        Assert.True(WaitFor(Function() group.State.IsIdle AndAlso group.Motors.All(Function(m) m.IsIdle AndAlso m.Speed.Value = 0)),
                    $"group {group.State.StateName} at {String.Join(", ", group.Motors.Select(Function(m) m.Position.Value))}")
        ' The stop also drops the waiting movement, so LoadedMovement ends up Nothing.
        Assert.Null(group.LoadedMovement)
    End Sub

    <Fact>
    Public Sub OnlyMotorsWithTheSameKindOfControllerJoinAGroup()
        Dim group = NewGroupOfTwo()
        Dim member = group.Motors(0)
        Dim other = NewIdleMotor()
        Dim added As New List(Of Motor)
        ' Every motor announced by MotorAddedToGroup is collected; only the one added in this test
        ' is expected.
        AddHandler Show.Instance.Stagehands.MotorAddedToGroup, Sub(m) added.Add(m)
        ' A motor already in the group and a whole group are both refused, while a fresh idle
        ' motor is accepted.
        Assert.False(group.MotorCanBeAdded(member))
        Assert.False(group.MotorCanBeAdded(Show.Instance.Stagehands.AddNewMotorGroup(False)))
        Assert.True(group.MotorCanBeAdded(other))

        other.Name = "Older"
        ' A simulated hardware version of "5" changes the motor's controller kind. The refusal is
        ' polled rather than read once.
        other.SimulatingHardwareVersion = "5"
        Assert.True(WaitFor(Function() Not group.MotorCanBeAdded(other)))
        ' The motor is added anyway. It must leave the show's list, be announced once, stay
        ' findable by name and map back to this group.
        group.AddMotorFromShowToGroup(other)
        Assert.DoesNotContain(other, Show.Instance.Stagehands)
        Assert.Equal({other}, added)
        Assert.Same(other, Show.Instance.Stagehands.DeeplyFindMotorByName("Older"))
        Assert.Same(group, Show.Instance.Stagehands.GetGroupMotorFromChildMotor(other))
        ' With a mismatched member the group may not be grouped. Moving that motor back to the
        ' show restores this.
        Assert.False(group.AllowedToBeGrouped)

        group.MoveMotorToShow(other)
        Assert.True(group.AllowedToBeGrouped)
        Assert.Contains(other, Show.Instance.Stagehands)
    End Sub

    ''' <summary>
    ''' The jog panel jogs a group through GroupsJogManager: start at the stop value, then a slider speed.
    ''' </summary>
    <Fact>
    Public Sub JoggingAGroupMovesBothMotorsAtTheSameSpeedAndStopsThem()
        Dim group = NewGroupOfTwo()
        Dim states = Function() $"group {group.State.StateName}: {String.Join(", ", group.Motors.Select(Function(m) $"{m.State.StateName} {m.Speed.Value}"))}"
        Dim jog As New Jogging.GroupsJogManager(Selection(group))
        jog.PrepJog()
        ' 128 is the jog's stop value, so the group enters its jogging-stopped state without
        ' moving.
        jog.StartJog(128)
        Assert.True(WaitFor(Function() group.State.StateName = "GroupGroupJoggingStopped"), $"group {group.State.StateName}")
        ' A speed within the throttle period after the start is dropped, as the panel's would be.
        Assert.True(WaitFor(Function() jog.ChangeJogSpeed(128 + 100) = 228))
        ' 100 from the stop value is squared to 79 of 127: both run at 79/127 of the group's 10000.
        Assert.True(WaitFor(Function() group.Motors.All(Function(m) Math.Abs(m.Speed.Value - 6220) < 1 AndAlso m.Speed.Value = group.Motors(0).Speed.Value)), states())
        jog.EndJog()
        Assert.True(WaitFor(Function() group.State.IsIdle AndAlso group.Motors.All(Function(m) m.IsIdle AndAlso m.Speed.Value = 0)), states())
    End Sub

    ''' <summary>
    ''' The group connect/disconnect commands go through the group's Connection to each motor; the
    ''' group's connection status follows its motors and tells of each change.
    ''' </summary>
    <Fact>
    Public Sub TheGroupsConnectionDisconnectsAndConnectsItsMotorsAndFollowsThem()
        Dim group = NewGroupOfTwo()
        Dim connection = group.Connection
        Dim statusTold As Integer
        ' The counter is raised with Interlocked because the handler and the WaitFor checks may
        ' touch it from different threads.
        AddHandler connection.PropertyChanged, Sub(s, e) If e.PropertyName = "Status" Then Threading.Interlocked.Increment(statusTold)
        Dim states = Function() $"group {group.State.StateName} {connection.Status}: {String.Join(", ", group.Motors.Select(Function(m) m.Connection.Status))}"

        ' Disconnecting the group's Connection must disconnect each motor, move the group to
        ' GroupDisconnected and show Disconnected on the group connection.
        connection.Disconnect()
        Assert.True(WaitFor(Function() group.Motors.All(Function(m) m.Connection.Status <> ConnectionState.Connected) AndAlso
                                TypeOf group.State Is MotorStates.GroupStates.GroupDisconnected AndAlso connection.Status = ConnectionState.Disconnected), states())
        connection.Connect()
        Assert.True(WaitFor(Function() group.Motors.All(Function(m) m.Connection.Status = ConnectionState.Connected) AndAlso
                                group.State.IsIdle AndAlso connection.Status = ConnectionState.Connected), states())

        ' The count is taken here, so the next wait proves a fresh Status notification caused by a
        ' single motor's drop.
        Dim told = statusTold
        ' Dropping one motor alone is enough for the group connection to read Disconnected.
        group.Motors(0).Connection.Disconnect()
        Assert.True(WaitFor(Function() connection.Status = ConnectionState.Disconnected AndAlso statusTold > told), states())
        group.Motors(0).Connection.Connect()
        Assert.True(WaitFor(Function() connection.Status = ConnectionState.Connected AndAlso group.State.IsIdle), states())
    End Sub

    ''' <summary>
    ''' Wraps the given stagehands in an IdentityStagehandList tied to the show's list, the form
    ''' that the jog manager and the selection sorting read.
    ''' </summary>
    Private Shared Function Selection(ParamArray hands As Stagehand()) As IdentityStagehandList
        Return New IdentityStagehandList(hands, Show.Instance.Stagehands)
    End Function

    <Fact>
    Public Sub ASelectionIsSortedIntoGroupsPartsOfGroupsAndLoneMotors()
        Dim unlocked = NewGroupOfTwo()
        ' True makes a locked group. AddNewMotor adds motors without waiting for idle, which the
        ' sorting does not need.
        Dim locked = Show.Instance.Stagehands.AddNewMotorGroup(True)
        Dim lockedMember = Show.Instance.Stagehands.AddNewMotor()
        locked.AddMotorFromShowToGroup(lockedMember)
        Dim lone = Show.Instance.Stagehands.AddNewMotor()

        Assert.True(Selection(lone).IsUngroupedMotors)
        Assert.True(Selection(unlocked).IsGroups)
        ' One member of an unlocked group counts as a partial group.
        Assert.True(Selection(unlocked.Motors(0)).IsPartialGroups)
        Dim lockedPart = Selection(lockedMember, lone)
        ' A locked group's member selected with a lone motor is a locked partial selection, and
        ' neither a plain partial nor a mixed one.
        Assert.True(lockedPart.IsLockedPartialGroups)
        Assert.False(lockedPart.IsPartialGroups OrElse lockedPart.IsGroupsAndMotors)
        ' A whole group, one of its members and a lone motor are sorted into Groups, PartialGroups
        ' and UngroupedMotors respectively.
        Dim mixed = Selection(unlocked, unlocked.Motors(1), lone)
        Assert.True(mixed.IsGroupsAndMotors)
        Assert.Equal({unlocked}, mixed.Groups)
        Assert.Equal({unlocked.Motors(1)}, mixed.PartialGroups)
        Assert.Equal({lone}, mixed.UngroupedMotors)
        Assert.False(mixed.IsGroups OrElse mixed.IsUngroupedMotors OrElse mixed.IsVariousStagehands)
        ' Mixing a motor with an Fx makes the selection various.
        Assert.True(Selection(lone, Show.Instance.Stagehands.AddNewFx()).IsVariousStagehands)
    End Sub

End Class
