' Positions spikes around a circular track. Each spike is pushed out to the track radius on X and
' then rotated about Y by an angle the converter derives from its Value and the clockwise flag.
' Changing the radius or the direction rebuilds every spike transform, while a call with the
' current value does nothing.
Imports System.Windows.Media
Public Class RotationAxisSpikeController
    Inherits SpikeController

    Private _isClockwiseRotation As Boolean
    Private _trackRadius As Double
    Private Shared PositionToRotationConverter As New Converters.MotorPositionToTurntableRotationConverter
    Public Sub New(spikes As ObjectModel.ObservableCollection(Of ViewModels.Movements.SpikeVM), sceneryDims As Media3D.Size3D, motorPosition As SpikemarkCore.Position,
                   isClockwiseRotation As Boolean, trackRadius As Double)
        MyBase.New(spikes, sceneryDims, motorPosition)
        _trackRadius = trackRadius
        _isClockwiseRotation = isClockwiseRotation
        ' Needed because the base constructor already built transforms through
        ' CreateSpikeTransform before these fields were set, while the radius was still 0 and the
        ' flag still False.
        UpdateSpikeTransforms()
    End Sub

    Public Sub UpdateClockwiseRotation(isClockwiseRotation As Boolean)
        If isClockwiseRotation <> _isClockwiseRotation Then
            _isClockwiseRotation = isClockwiseRotation
            UpdateSpikeTransforms()
        End If
    End Sub
    Public Sub UpdateTrackRadius(trackRadius As Double)
        If trackRadius <> _trackRadius Then
            _trackRadius = trackRadius
            UpdateSpikeTransforms()
        End If
    End Sub
    Protected Overrides Function CreateSpikeTransform(spike As ViewModels.Movements.SpikeVM) As Media3D.Transform3D
        Dim transformGroup As New Media3D.Transform3DGroup()

        Dim Translate = New Media3D.TranslateTransform3D(_trackRadius, 0, 0)
        transformGroup.Children.Add(Translate)

        Dim Rotate As Double = CDbl(PositionToRotationConverter.Convert({spike.Value, _isClockwiseRotation}, Nothing, Nothing, Nothing))
        transformGroup.Children.Add(New Media3D.RotateTransform3D(New Media3D.AxisAngleRotation3D(New Media3D.Vector3D(0, 1, 0), Rotate)))

        Return transformGroup
    End Function

End Class
