' Draws a straight track as one group of three Ab3d visuals: a box bar lying along positive local
' X, a green box marker at the origin, and a green sphere at the far end. The start and end
' positions and the transform are fields of TrackVisualBase; OnPositionsChanged recomputes the
' length from them and repositions all three pieces. Visibility and material changes go through a
' dispatcher Invoke. Only the bar's material is recolored.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Namespace Visuals
Public Class StraightTrackVisual
    Inherits TrackVisualBase

#Region "Fields"
    Private _track As Ab3d.Visuals.BoxVisual3D
    Private _startMarker As Ab3d.Visuals.BoxVisual3D
    Private _endMarker As Ab3d.Visuals.SphereVisual3D

    Private _length As Double
    Private _visualGroup As ModelVisual3D
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Track As ModelVisual3D
        Get
            Return _visualGroup
        End Get
    End Property
#End Region

#Region "Construction"
    Public Sub New(startPosition As Double, endPosition As Double, Transform As Transform3D)
        _transform = Transform
        _startPosition = startPosition
        _endPosition = endPosition
        ' The length is a distance, so reversed limits give the same bar. Example: start -2 and
        ' end 5 give length 7, and the bar is centered at 3.5, spanning 0 to 7.
        _length = Math.Abs(endPosition - startPosition)

        _track = New Ab3d.Visuals.BoxVisual3D With {
            .CenterPosition = New Point3D(_length / 2.0, 0, 0),
            .Size = New Size3D(_length, TRACK_HEIGHT, TRACK_WIDTH),
            .Material = New DiffuseMaterial(New SolidColorBrush(Colors.CornflowerBlue)),
            .IsVisible = True}
        _startMarker = New Ab3d.Visuals.BoxVisual3D With {
            .CenterPosition = New Point3D(0.0, 0, 0),
            .Size = New Size3D(TRACK_MARKER_SIZE, TRACK_MARKER_SIZE, TRACK_MARKER_SIZE),
            .Material = New DiffuseMaterial(New SolidColorBrush(Colors.ForestGreen)),
            .IsVisible = True
        }
        _endMarker = New Ab3d.Visuals.SphereVisual3D With {
            .CenterPosition = New Point3D(_length, 0, 0),
            .Radius = 0.30000000000000004,
            .Material = New DiffuseMaterial(New SolidColorBrush(Colors.ForestGreen)),
            .IsVisible = True
        }

        _visualGroup = New ModelVisual3D
        _visualGroup.Children.Add(_track)
        _visualGroup.Children.Add(_startMarker)
        _visualGroup.Children.Add(_endMarker)

        ' A Nothing transform leaves the group untransformed; TrackAxisController passes Nothing
        ' and places the track through its own Visual.
        If _transform IsNot Nothing Then _visualGroup.Transform = _transform
        ' Re-derives the length and placement through the same path used when positions change
        ' later.
        OnPositionsChanged()
    End Sub
#End Region

#Region "Interface Implementation"
    Public Overrides Sub ToggleVisibility(isVisible As Boolean)
        ' The flag and all three pieces are updated together on the dispatcher's thread.
        GetADispatcher().Invoke(Sub()
                                    _isVisible = isVisible
                                    _track.IsVisible = isVisible
                                    _startMarker.IsVisible = isVisible
                                    _endMarker.IsVisible = isVisible
                                End Sub)
    End Sub
    Public Overrides Sub UpdateColor(color As Color)
        ' Both color overloads end up in UpdateMaterial, so the start and end markers keep their
        ' ForestGreen material.
        UpdateColor(New SolidColorBrush(color))
    End Sub
    Public Overrides Sub UpdateColor(color As SolidColorBrush)
        UpdateMaterial(New DiffuseMaterial(color))
    End Sub

    Public Overrides Sub UpdateMaterial(material As Media3D.Material)
        GetADispatcher().Invoke(Sub() _track.Material = material)
    End Sub
#End Region

#Region "Methods"
    Protected Overrides Sub OnPositionsChanged()
        ' Geometry always starts at the local origin; only the difference between the two
        ' positions affects placement, not their absolute values.
        _length = Math.Abs(_endPosition - _startPosition)
        ' Track
        _track.CenterPosition = New Point3D(_length / 2.0, 0, 0)
        _track.Size = New Size3D(_length, TRACK_HEIGHT, TRACK_WIDTH)
        ' Start Marker
        _startMarker.CenterPosition = New Point3D(0.0, 0, 0)
        ' End Marker
        _endMarker.CenterPosition = New Point3D(_length, 0, 0)
    End Sub
#End Region
End Class
End Namespace
