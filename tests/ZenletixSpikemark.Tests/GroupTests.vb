Imports Xunit
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements

<Collection("Show")>
Public Class GroupTests
    Implements IDisposable

    Public Sub New()
        Show.Instance.ClearShow()
        Show.Instance.CueSelectionManager.IsSimulating = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Show.Instance.ClearShow()
    End Sub

    ''' <summary>
    ''' Two simulated motors put into a new group the way the group command does.
    ''' </summary>
    Private Shared Function NewGroupOfTwo() As MotorGroup
        Dim a = MotorTests.NewIdleMotor()
        Dim b = MotorTests.NewIdleMotor()
        Dim group = Show.Instance.Stagehands.AddNewMotorGroup(False)
        group.AddMotorFromShowToGroup(a)
        group.AddMotorFromShowToGroup(b)
        Assert.True(MotorTests.WaitFor(Function() group.State.IsIdle), $"group {group.State.StateName}")
        Return group
    End Function

    ''' <summary>
    ''' Loads and runs a group movement to start + offset, as the move-to-position dialog does.
    ''' </summary>
    Private Shared Sub RunGroupBy(group As MotorGroup, offset As Double)
        Dim move As New GroupMovement(group, True)
        For Each child As MotorMovement In move.Children
            child.Position.Value = child.Motor.Position.Value + offset
        Next
        group.LoadMovement(move)
        Assert.True(MotorTests.WaitFor(Function() group.State.IsLoaded), $"group {group.State.StateName}")
        group.RunMovement(move)
    End Sub

    <Fact>
    Public Sub AGroupOfTwoSimulatedMotorsMovesBoth()
        Dim group = NewGroupOfTwo()
        Dim starts = group.Motors.Select(Function(m) m.Position.Value).ToList()
        RunGroupBy(group, 2000)
        Assert.True(MotorTests.WaitFor(Function() group.State.IsComplete), $"group {group.State.StateName}")
        For i = 0 To 1
            Assert.Equal(starts(i) + 2000, group.Motors(i).Position.Value, 0)
        Next
    End Sub

    <Fact>
    Public Sub SoftStopOfAGroupEndsBothMotorsShortOfTheTarget()
        Dim group = NewGroupOfTwo()
        RunGroupBy(group, 50000)
        Assert.True(MotorTests.WaitFor(Function() group.Motors.All(Function(m) m.Speed.Value > 0)), $"group {group.State.StateName}")
        group.SoftStop()
        Assert.True(MotorTests.WaitFor(Function() group.State.IsIdle AndAlso group.Motors.All(Function(m) m.IsIdle AndAlso m.Speed.Value = 0 AndAlso m.Position.Value < 40000)),
                    $"group {group.State.StateName} at {String.Join(", ", group.Motors.Select(Function(m) m.Position.Value))}")
    End Sub

    <Fact>
    Public Sub OnlyMotorsWithTheSameKindOfControllerJoinAGroup()
        Dim group = NewGroupOfTwo()
        Dim member = group.Motors(0)
        Dim other = MotorTests.NewIdleMotor()
        Dim added As New List(Of Motor)
        AddHandler Show.Instance.Stagehands.MotorAddedToGroup, Sub(m) added.Add(m)
        Assert.False(group.MotorCanBeAdded(member))
        Assert.False(group.MotorCanBeAdded(Show.Instance.Stagehands.AddNewMotorGroup(False)))
        Assert.True(group.MotorCanBeAdded(other))

        other.Name = "Older"
        other.SimulatingHardwareVersion = "5"
        Assert.True(MotorTests.WaitFor(Function() Not group.MotorCanBeAdded(other)))
        group.AddMotorFromShowToGroup(other)
        Assert.DoesNotContain(other, Show.Instance.Stagehands)
        Assert.Equal({other}, added)
        Assert.Same(other, Show.Instance.Stagehands.DeeplyFindMotorByName("Older"))
        Assert.Same(group, Show.Instance.Stagehands.GetGroupMotorFromChildMotor(other))
        Assert.False(group.AllowedToBeGrouped)

        group.MoveMotorToShow(other)
        Assert.True(group.AllowedToBeGrouped)
        Assert.Contains(other, Show.Instance.Stagehands)
    End Sub

    Private Shared Function Selection(ParamArray hands As Stagehand()) As IdentityStagehandList
        Return New IdentityStagehandList(hands, Show.Instance.Stagehands)
    End Function

    <Fact>
    Public Sub ASelectionIsSortedIntoGroupsPartsOfGroupsAndLoneMotors()
        Dim unlocked = NewGroupOfTwo()
        Dim locked = Show.Instance.Stagehands.AddNewMotorGroup(True)
        Dim lockedMember = Show.Instance.Stagehands.AddNewMotor()
        locked.AddMotorFromShowToGroup(lockedMember)
        Dim lone = Show.Instance.Stagehands.AddNewMotor()

        Assert.True(Selection(lone).IsUngroupedMotors)
        Assert.True(Selection(unlocked).IsGroups)
        Assert.True(Selection(unlocked.Motors(0)).IsPartialGroups)
        Dim lockedPart = Selection(lockedMember, lone)
        Assert.True(lockedPart.IsLockedPartialGroups)
        Assert.False(lockedPart.IsPartialGroups OrElse lockedPart.IsGroupsAndMotors)
        Dim mixed = Selection(unlocked, unlocked.Motors(1), lone)
        Assert.True(mixed.IsGroupsAndMotors)
        Assert.Equal({unlocked}, mixed.Groups)
        Assert.Equal({unlocked.Motors(1)}, mixed.PartialGroups)
        Assert.Equal({lone}, mixed.UngroupedMotors)
        Assert.False(mixed.IsGroups OrElse mixed.IsUngroupedMotors OrElse mixed.IsVariousStagehands)
        Assert.True(Selection(lone, Show.Instance.Stagehands.AddNewFx()).IsVariousStagehands)
    End Sub

End Class
