' Adapts a motor's position to a single-axis provider by turning the motor's Position into a
' translation offset and a turntable rotation angle through two shared converters. The constructor
' syncs once and then listens to the motor. Whenever the motor swaps its Position object, the
' handler moves to the new one. Changes to the position's Value, MinReverse or Units recompute
' Offset and Angle and raise AxisPositionChanged.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore

Public Class MotorToSingleAxisProviderAdapter
    Inherits BaseSingleAxisProvider

    ''' <summary>
    ''' _motorVM must be set before the first sync, because the angle conversion reads
    ''' _motorVM.Scenery.
    ''' </summary>
    Public Sub New(motorVM As ViewModels.Stagehands.MotorVM)
        _motorVM = motorVM
        _motor = motorVM.BackingMotor
        UpdateMotorPositionFromSource()

        AddHandler _motor.PropertyChanged, AddressOf OnMotorPropertyChanged
    End Sub

    Protected _motorVM As ViewModels.Stagehands.MotorVM
    Protected _motor As Motor

    Private _position As Position
    Public Property Position As Position
        Get
            Return _position
        End Get
        Set(value As Position)
            If Not (value Is _position) Then
                _position = value
                NotifyAxisPositionChanged()
            End If
        End Set
    End Property

    Private Sub UpdateMotorPositionFromSource()
        ' Detach from the old position before replacing it, so that a discarded Position no longer
        ' drives this adapter.
        If _position IsNot Nothing Then
            RemoveHandler _position.PropertyChanged, AddressOf OnMotorPositionPropertyChanged
        End If

        ' This is a reference comparison, so the event is raised here only when a different
        ' Position object arrived; value changes on the same object are reported by
        ' OnMotorPositionPropertyChanged instead.
        Dim positionReplaced As Boolean = Not (_motor.Position Is _position)
        _position = _motor.Position
        ConvertPosition()
        If positionReplaced Then NotifyAxisPositionChanged()

        If _position IsNot Nothing Then
            AddHandler _position.PropertyChanged, AddressOf OnMotorPositionPropertyChanged
        End If
    End Sub

    Private Sub ConvertPosition()
        Offset = ConvertPositionToOffset()
        Angle = ConvertPositionToAngle()
    End Sub

    Protected Shared OffsetConverter As New Converters.MotorPositionToOffsetConverter
    Protected Shared AngleConverter As New Converters.MotorPositionToTurntableRotationConverter

    Private Function ConvertPositionToOffset() As Double
        ' A missing position yields 0 for both offset and angle.
        If _position Is Nothing Then Return 0
        ConvertPositionToOffset = CDbl(OffsetConverter.Convert(New Object() {_position.Value, _position.MinReverse, _position.Units}, Nothing, Nothing, Nothing))
    End Function

    Public Function ConvertPositionToAngle() As Double
        If _position Is Nothing Then Return 0
        Return CDbl(AngleConverter.Convert(New Object() {_position.Value, _motorVM.Scenery.WagonRotationClockwise}, Nothing, Nothing, Nothing))
    End Function

    Private Sub OnMotorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Position" Then
            UpdateMotorPositionFromSource()
        End If
    End Sub

    Private Sub OnMotorPositionPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Value" OrElse e.PropertyName = "MinReverse" OrElse e.PropertyName = "Units" Then
            ConvertPosition()
            NotifyAxisPositionChanged()
        End If
    End Sub

End Class
