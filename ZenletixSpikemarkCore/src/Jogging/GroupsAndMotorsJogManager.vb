' Jogs a mixed selection by splitting it into child managers and passing every jog call on to
' them. At construction the selection is divided into ungrouped motors, partial groups and full
' groups. Each non-empty category gets its own manager, in that order, and the managers are held
' in an immutable list. Prep, start, end, speed and increment calls go to each child in turn. The
' base class keeps this manager's own jogging flag, throttle stopwatch and increment offset.
Imports System.Collections.Concurrent
Imports System.Collections.Immutable
Imports System.IO.Ports
Imports ZENLETIX.Logging

Namespace Jogging
    Public Class GroupsAndMotorsJogManager
        Inherits BaseJogManager

        Public Sub New(stagehandList As IdentityStagehandList)
            MyBase.New(stagehandList)
        End Sub

        Protected Overrides Sub SetStagehandsToJog(stagehandList As IdentityStagehandList)
            If Not stagehandList.IsGroupsAndMotors Then Throw New ArgumentException("GroupsAndMotorsJogManager 
                                                    only operates on a mix of Motors, Groups, and Partial Groups")
            MyBase.SetStagehands(stagehandList)
            ' This runs from the base constructor, so Children is filled before any jog call can
            ' arrive.
            PopulateChildrenJoggers(stagehandList)
        End Sub

        ''This is hardcoded for UNGROUPED MOTORS first, the groups
        Private Sub PopulateChildrenJoggers(ByVal stagehandList As IdentityStagehandList)

            ' A category with no members adds no child, so Children holds between zero and three
            ' managers; with none, every forwarded call does nothing.
            Dim tempChildrenJoggers As New List(Of IJogManager)
            Dim motors As List(Of Stagehand)
            Dim mIdentityList As IdentityStagehandList
            Dim partials As List(Of Stagehand)
            Dim pIdentityList As IdentityStagehandList
            Dim groups As List(Of Stagehand)
            Dim gIdentityList As IdentityStagehandList

            If stagehandList.UngroupedMotors.Count > 0 Then
                'Create an IdentityStagehandList with the ungrouped motors
                motors = New List(Of Stagehand)
                motors.AddRange(stagehandList.UngroupedMotors)
                ' Each child gets a new list holding only its category, sharing the parent's
                ' MotorGroupProvider.
                mIdentityList = New IdentityStagehandList(motors, stagehandList.MotorGroupProvider)
                'Add the ungrouped velocity joggers to the list of joggers
                tempChildrenJoggers.Add(New VelocityJogManager(mIdentityList))
            End If

            If stagehandList.PartialGroups.Count > 0 Then
                partials = New List(Of Stagehand)
                partials.AddRange(stagehandList.PartialGroups)
                pIdentityList = New IdentityStagehandList(partials, stagehandList.MotorGroupProvider)
                tempChildrenJoggers.Add(New PartialGroupsJogManager(pIdentityList))
            End If

            If stagehandList.Groups.Count > 0 Then
                groups = New List(Of Stagehand)
                groups.AddRange(stagehandList.Groups)
                gIdentityList = New IdentityStagehandList(groups, stagehandList.MotorGroupProvider)
                tempChildrenJoggers.Add(New GroupsJogManager(gIdentityList))
            End If

            'Convert from IList to IImmutableList, and then assign it to the _childrenJoggers
            Me._childrenJoggers = ImmutableList(Of IJogManager).Empty.AddRange(tempChildrenJoggers)

        End Sub

        ''' <summary>
        ''' The Children override below returns this list, which replaces the base's always-empty
        ''' one, so the loops over Me.Children reach the real children.
        ''' </summary>
        Private _childrenJoggers As ImmutableList(Of IJogManager)
        Public Overrides ReadOnly Property Children As ImmutableList(Of IJogManager)
            Get
                Return _childrenJoggers
            End Get
        End Property


        Public Overrides ReadOnly Property JoggingPosition As String
            Get
                ' Shows the range of every child's positions as lowest:highest, e.g. values 5.5
                ' and 2.0 give "2.0" and "5.5" with their symbols, joined by a colon.
                Return MyBase.FormatMultiplePositions(Me.JoggingPositions)
            End Get
        End Property

        'Necessary as the multi-jog combines both groups and motors, and we access the lowest motor position, 
        'in order to start jogging at the lowest point so all stagehands don't extend below the floor
        Public Overrides ReadOnly Property JoggingPositions As List(Of Position)
            Get
                ' Positions are concatenated in child order and are not sorted, which is enough
                ' because FormatMultiplePositions only looks for the minimum and maximum.
                Dim aggregateJoggingPositions As New List(Of Position)
                For Each jogger In _childrenJoggers
                    aggregateJoggingPositions.AddRange(jogger.JoggingPositions)
                Next
                Return aggregateJoggingPositions
            End Get
        End Property

        Public Overrides Sub PrepJog()
            For Each child In Me.Children
                child.PrepJog()
            Next
        End Sub

        Public Overrides Sub StartJog(startSpeed As Integer)
            ' The base call marks this manager as jogging and restarts its throttle stopwatch
            ' before any child starts.
            MyBase.StartJog(startSpeed)
            For Each child In Me.Children
                child.StartJog(startSpeed)
            Next
        End Sub

        Public Overrides Sub EndJog()
            ' Children end before the base call, so IsJogging turns false only after every child
            ' has been told to stop; JogModule swaps managers on that change.
            For Each child In Me.Children
                child.EndJog()
            Next
            MyBase.EndJog()
        End Sub

        ''' <summary>
        ''' This throttle governs the whole selection; accepted speeds go straight to each child.
        ''' </summary>
        Public Overrides Sub HandleNewJogSpeed(ByVal newSpeed As Integer)
            ' Speeds reach here only after this manager's own 250 ms throttle has passed. Children
            ' derived from BaseJogManager therefore take HandleNewJogSpeed directly and skip their
            ' own window, while any other child goes through its ChangeJogSpeed.
            For Each child In Me.Children
                Dim baseChild As BaseJogManager = TryCast(child, BaseJogManager)
                If baseChild IsNot Nothing Then baseChild.HandleNewJogSpeed(newSpeed) Else child.ChangeJogSpeed(newSpeed)
            Next

        End Sub

        Public Overrides Sub IncrementJogPosition(increment As Double, Optional delayStartMS As Integer = 700)
            For Each child In Me.Children
                child.IncrementJogPosition(increment, delayStartMS)
            Next
            ' The parent keeps its own running total so that IncrementAmount reports the combined
            ' offset, e.g. +0.5 then +0.5 reads "1.0"; EndJog resets it to zero.
            IncrementOffset += increment
        End Sub

    End Class
End Namespace
