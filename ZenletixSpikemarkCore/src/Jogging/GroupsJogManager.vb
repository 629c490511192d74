' Jogs a selection of motor groups by handing each step to the groups themselves. At construction
' the selection is validated and cast to an immutable MotorGroup list, and later calls loop over
' that list. StartJog sends only a direction. Speed changes send a direction plus a magnitude and
' record the raw speed on each group. Increments start timed incremental moves.
Imports System.Collections.Immutable
Imports System.IO.Ports
Imports Zenletix.SpikemarkCore.Rs485Coms
Imports ZENLETIX.Logging

Namespace Jogging
    Public Class GroupsJogManager
        Inherits BaseJogManager

        Public Sub New(stagehandList As IdentityStagehandList)
            MyBase.New(stagehandList)
        End Sub

        Protected Overrides Sub SetStagehandsToJog(stagehandList As IdentityStagehandList)
            If Not stagehandList.IsGroups Then Throw New ArgumentException("GroupsJogManager only operates on Motor Groups")
            MyBase.SetStagehands(stagehandList)
            ' Each item is cast to MotorGroup; an item of any other type makes CType throw.
            Dim groups As New List(Of MotorGroup)(From item In Me.Stagehands.Items
                                                  Select CType(item, MotorGroup))
            Me.Groups = ImmutableList(Of MotorGroup).Empty.AddRange(groups)
        End Sub

        Protected Property Groups As ImmutableList(Of MotorGroup)


        Public Overrides ReadOnly Property JoggingPosition As String
            Get
                Return $"{MyBase.FormatMultiplePositions(Me.JoggingPositions)}"
            End Get
        End Property

        Public Overrides ReadOnly Property JoggingPositions As List(Of Position)
            Get
                ' Flattens every motor of every group, so two groups of three motors give six
                ' positions.
                Return (From jogGroup In _Groups
                        From groupMotor In jogGroup.Motors
                        Select groupMotor.Position).ToList
            End Get
        End Property

        Public Overrides Sub PrepJog()

        End Sub

        Public Overrides Sub StartJog(startSpeed As Integer)
            MyBase.StartJog(startSpeed)
            ' Direction alone starts the groups; e.g. a start speed of 100 is below 128 and gives
            ' direction 0.
            Dim direction As Integer = Me.JogDirection(startSpeed)
            For Each group In _Groups
                group.StartJog(direction)
                ActivityLog.LogInfo(Me, "Starting groups jog")
            Next
        End Sub

        Public Overrides Sub HandleNewJogSpeed(ByVal newSpeed As Integer)
            For Each group In _Groups
                ' For a speed of 200 the direction is 1 and the velocity 72, while LastJogSpeed
                ' keeps the unsplit 200.
                group.ChangeJogSpeed(Me.JogDirection(newSpeed), Me.JogVelocity(newSpeed))
                group.LastJogSpeed = newSpeed
            Next
        End Sub

        Public Overrides Sub IncrementJogPosition(ByVal increment As Double, Optional delayStartMS As Integer = 700)
            For Each group In _Groups
                group.StartIncrementalMove(increment, delayStartMS)
            Next
            ' Running total shown by IncrementAmount until EndJog clears it.
            IncrementOffset += increment
        End Sub

        Public Overrides Sub EndJog()
            For Each group In _Groups
                group.EndJog()
            Next
            MyBase.EndJog()
        End Sub

    End Class
End Namespace
