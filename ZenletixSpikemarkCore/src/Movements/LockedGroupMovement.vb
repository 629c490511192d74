' Moves every motor of a MotorGroup together as one locked group. LoadChildren creates and loads
' one MotorMovement per motor with the group's target position, speed, acceleration and
' deceleration. RunChildren enables those motors and then starts the group profile, and
' UnloadChildren hands each one back to its motor. The child list is rebuilt on each load and must
' exist before run or unload are called. Changes to the group's motor collection raise a tree
' update.
Namespace Movements
Public Class LockedGroupMovement
    Inherits BaseGroupMovement

    Private _runGoables As List(Of MotorMovement)
    Public Sub New(ByVal group As MotorGroup)
        ' Passes through the Stagehand overload, which casts back to MotorGroup for the base
        ' constructor.
        Me.New(CType(group, Stagehand), Guid.NewGuid)

        If group IsNot Nothing Then
            AddHandler group.Motors.CollectionChanged, AddressOf OnMotorGroupChildCollectionChanged
        End If

    End Sub
    Public Sub New(ByVal stagehand As Stagehand, ByVal movementGuid As Guid)
        MyBase.New(CType(stagehand, MotorGroup), movementGuid)

        If Me.MotorGroup IsNot Nothing Then
            AddHandler Me.MotorGroup.Motors.CollectionChanged, AddressOf OnMotorGroupChildCollectionChanged
        End If
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return $"Locked group movement ({Guid}) for {Me.MotorGroup.Name}"
        End Get
    End Property

    Public Overrides Sub LoadChildren()
        ' A fresh list is made on each load, so children from an earlier load are no longer
        ' tracked here.
        Me._runGoables = New List(Of MotorMovement)
        For Each motor As Motor In Me.MotorGroup.Motors
            Dim movement As New MotorMovement(motor)
            movement.Position.Value = Me.Position.Value
            movement.Speed = Me.Speed
            movement.Acceleration = Me.Acceleration
            movement.Deceleration = Me.Deceleration
            movement.Load()
            Me._runGoables.Add(movement)
        Next
    End Sub

    Public Overrides Sub UnloadChildren()
        ' Iterates a snapshot, so changes made to the list during unloading do not break the loop.
        For Each movement As MotorMovement In Me._runGoables.ToList
            movement.Motor.UnloadMovement(movement)
        Next
    End Sub

    Public Overrides Sub RunChildren()
        For Each movement As MotorMovement In Me._runGoables.ToList
            movement.Motor.State.BeginEnable()
        Next

        ' The group profile starts only after every child motor has been asked to enable.
        Me.MotorGroup.State.StartGroupProfile()
    End Sub

    Public Overrides Sub CopyFrom(anotherOldMovement As IGoable)
        ' A source of any other type is ignored and leaves this movement unchanged.
        Dim oldMovement As LockedGroupMovement = TryCast(anotherOldMovement, LockedGroupMovement)
        If oldMovement IsNot Nothing Then
            Me.Speed = oldMovement.Speed
            Me.Acceleration = oldMovement.Acceleration
            Me.Deceleration = oldMovement.Deceleration
            ' Example: for a position whose Name is "", only the numeric Value is copied into this
            ' spike. A named marker instead replaces this movement's Position with the source's
            ' own spike object.
            If String.IsNullOrEmpty((oldMovement.Position.Name)) Then
                'integer based position
                Me.Position.Value = oldMovement.Position.Value
            Else
                'marker based positioning
                Me.Position = oldMovement.Position
            End If
        End If
    End Sub


    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim newGoable As New LockedGroupMovement(Me.MotorGroup)
        newGoable.CopyFrom(Me)
        Return newGoable
    End Function

    Private Sub OnMotorGroupChildCollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        RaiseTreeIsUpdatingEvent()
    End Sub
End Class
End Namespace
