' Drives a single axis from a motor movement's target rather than from the motor's current
' position. The offset combines the movement Position's Value with the motor Position's MinReverse
' and Units, and the angle combines that Value with the motor scenery's WagonRotationClockwise.
' Four objects are watched: the movement, its motor, and each of their Position objects. When
' either owner replaces its Position, the handler moves across to the new object. Each relevant
' change recomputes Offset and Angle and raises AxisPositionChanged.
Imports System.ComponentModel
Imports Ab3d.Common

Public Class TargetMoveToSingleAxisProviderAdapter
    Inherits BaseSingleAxisProvider

    Public Sub New(movement As Zenletix.SpikemarkCore.Movements.MotorMovement)
        SetMovement(movement)
    End Sub

    ''' <summary>
    ''' This can be called again to retarget: all four old subscriptions are removed first so the
    ''' previous movement stops feeding this adapter. It expects the movement, its Motor and both
    ''' Position objects to be non-null, because each is dereferenced here.
    ''' </summary>
    Public Sub SetMovement(movement As Zenletix.SpikemarkCore.Movements.MotorMovement)

        If _movement IsNot Nothing Then
            RemoveHandler _movement.PropertyChanged, AddressOf OnMovementPropertyChanged
        End If

        If _motor IsNot Nothing Then
            RemoveHandler _motor.PropertyChanged, AddressOf OnMotorPropertyChanged
        End If

        If _motorPosition IsNot Nothing Then
            RemoveHandler _motorPosition.PropertyChanged, AddressOf OnMotorPositionPropertyChanged
        End If

        If _movementPosition IsNot Nothing Then
            RemoveHandler _movementPosition.PropertyChanged, AddressOf OnMovementPositionPropertyChanged
        End If

        _movement = movement
        _motor = movement.Motor
        _motorPosition = _motor.Position
        _movementPosition = _movement.Position

        AddHandler _movement.PropertyChanged, AddressOf OnMovementPropertyChanged
        AddHandler _motor.PropertyChanged, AddressOf OnMotorPropertyChanged
        AddHandler _motorPosition.PropertyChanged, AddressOf OnMotorPositionPropertyChanged
        AddHandler _movementPosition.PropertyChanged, AddressOf OnMovementPositionPropertyChanged

        ' The event is raised even when the new values equal the old ones, so listeners resync on
        ' every retarget.
        UpdateAxisPositionsFromSource()
        NotifyAxisPositionChanged()
    End Sub

    Protected _movement As Zenletix.SpikemarkCore.Movements.MotorMovement
    Protected _motor As Zenletix.SpikemarkCore.Motor

    Protected _movementPosition As Zenletix.SpikemarkCore.Spikes.Spike
    Protected _motorPosition As Zenletix.SpikemarkCore.Position

    Private Sub UpdateMotorPositionFromSource()
        If _motorPosition IsNot Nothing Then
            RemoveHandler _motorPosition.PropertyChanged, AddressOf OnMotorPositionPropertyChanged
        End If

        _motorPosition = _motor.Position()
        UpdateAxisPositionsFromSource()

        If _motorPosition IsNot Nothing Then
            AddHandler _motorPosition.PropertyChanged, AddressOf OnMotorPositionPropertyChanged
        End If
    End Sub

    Private Sub UpdateMovementPositionFromSource()
        If _movementPosition IsNot Nothing Then
            RemoveHandler _movementPosition.PropertyChanged, AddressOf OnMovementPositionPropertyChanged
        End If

        _movementPosition = _movement.Position()
        UpdateAxisPositionsFromSource()

        If _movementPosition IsNot Nothing Then
            AddHandler _movementPosition.PropertyChanged, AddressOf OnMovementPositionPropertyChanged
        End If
    End Sub

    Private Sub UpdateAxisPositionsFromSource()
        Offset = CDbl(OffsetConverter.Convert(New Object() {_movementPosition.Value, _motorPosition.MinReverse, _motorPosition.Units}, Nothing, Nothing, Nothing))
        ' Both values come from the movement's target Value and never from the motor's own Value.
        Angle = CDbl(AngleConverter.Convert(New Object() {_movementPosition.Value, _motor.Scenery.WagonRotationClockwise}, Nothing, Nothing, Nothing))
    End Sub

    Protected Shared OffsetConverter As New Converters.MotorPositionToOffsetConverter
    Protected Shared AngleConverter As New Converters.MotorPositionToTurntableRotationConverter

    Private Sub OnMotorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Position" Then
            UpdateMotorPositionFromSource()
            NotifyAxisPositionChanged()
        End If
    End Sub

    Private Sub OnMovementPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Position" Then
            UpdateMovementPositionFromSource()
            NotifyAxisPositionChanged()
        End If
    End Sub

    Private Sub OnMotorPositionPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' The motor position's Value is ignored because the axis shows the movement target; only
        ' its MinReverse and Units affect the offset.
        If e.PropertyName = "MinReverse" OrElse e.PropertyName = "Units" Then
            UpdateAxisPositionsFromSource()
            NotifyAxisPositionChanged()
        End If
    End Sub

    Private Sub OnMovementPositionPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only Value matters on the movement position, and other property changes on it are
        ' ignored.
        If e.PropertyName = "Value" Then
            UpdateAxisPositionsFromSource()
            NotifyAxisPositionChanged()
        End If
    End Sub

End Class
