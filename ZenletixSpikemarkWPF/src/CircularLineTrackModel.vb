' Draws the arc-shaped track for a rotating wagon using a LineArcVisual3D whose start and end
' angles are the base class's start and end positions. The constructor chooses the circle normal
' and zero-angle direction from the axis and derives a default radius from the bounding
' dimensions. The base class position setters call OnPositionsChanged, which copies both positions
' onto the arc; colour and visibility changes also go through the dispatcher.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Ab3d.DirectX
Imports Ab3d.Visuals

Public Class CircularLineTrackModel
  Inherits TrackVisualBase


  Dim _track As LineArcVisual3D
  Private _startCap As CircleVisual3D
  Private _endCap As RectangleVisual3D
  Private _visualGroup As ModelVisual3D


  ''' <summary>
  ''' Returning the arc lets the base UpdateTransform apply new transforms straight to it.
  ''' </summary>
  Public Overrides ReadOnly Property Track As ModelVisual3D
    Get
      Return _track
    End Get
  End Property

  Public Sub New(startPosition As Double, endPosition As Double, Transform As Media3D.Transform3D, axis As Axis, boundingDims As Vector3D, Optional invertDirection As Boolean = False, Optional radius As Double = 0)

    _axis = axis
    _transform = Transform
    _startPosition = startPosition
    _endPosition = endPosition

    Dim circleNormal As Vector3D
    Dim defaultRightVector As Vector3D

    Select Case _axis
      Case Axis.X
        circleNormal = New Vector3D(1, 0, 0)
        defaultRightVector = New Vector3D(0, 0, 1)
        ' Radius 0 means "derive": half the larger dimension perpendicular to the axis, e.g.
        ' Axis.X with dims (2, 4, 6) gives Max(4, 6) / 2 = 3.
        If radius = 0 Then radius = Math.Max(boundingDims.Y, boundingDims.Z) / 2.0
      Case Axis.Y
        circleNormal = New Vector3D(0, 1, 0)
        ' The zero-angle direction is an in-plane axis perpendicular to the normal, so angle 0
        ' points along it.
        defaultRightVector = New Vector3D(1, 0, 0)
        If radius = 0 Then radius = Math.Max(boundingDims.X, boundingDims.Z) / 2.0
      Case Axis.Z
        circleNormal = New Vector3D(0, 0, 1)
        defaultRightVector = New Vector3D(1, 0, 0)
        If radius = 0 Then radius = Math.Max(boundingDims.X, boundingDims.Y) / 2.0
      Case Else
        Throw New ArgumentException("Invalid Axis")
    End Select

    _track = New LineArcVisual3D With {
      .Radius = radius,
      .StartAngle = _startPosition,
      .EndAngle = _endPosition,
      .LineColor = Colors.CornflowerBlue,
      .LineThickness = 3,
      .IsVisible = True,
      .CircleNormal = circleNormal,
      .ZeroAngleDirection = defaultRightVector
    }
    _track.SetDXAttribute(CType(200, DXAttributeType), 1)
    ' With a null transform the arc is left untransformed.
    If _transform IsNot Nothing Then _track.Transform = _transform

    _isVisible = True

  End Sub

  ''' <summary>
  ''' Calculates the effective start and end angles for the circle
  ''' </summary>
  Private Sub CalculateCircleLimits(startAngle As Double, endAngle As Double, isInverted As Boolean)

    Dim mArc = Math.Abs(endAngle - startAngle)

    Return

  End Sub

  ''' <summary>
  ''' Changes the track start and end angles
  ''' </summary>
  Protected Overrides Sub OnPositionsChanged()

    ' Both angles are set every time because the base class calls this for a change to either
    ' position.
    GetADispatcher().Invoke(Sub()
                              _track.StartAngle = _startPosition
                              _track.EndAngle = _endPosition
                            End Sub)
    Return
  End Sub

  Public Overrides Sub UpdateColor(color As Color)
    GetADispatcher().Invoke(Sub()
                              _track.LineColor = color
                            End Sub)
  End Sub

  Public Overrides Sub UpdateColor(brush As SolidColorBrush)
    ' Delegates so both overloads share the dispatcher path.
    UpdateColor(brush.Color)
  End Sub

  Public Overrides Sub UpdateMaterial(material As Media3D.Material)
    Return

  End Sub

  Public Overrides Sub ToggleVisibility(isVisible As Boolean)
    GetADispatcher().Invoke(Sub()
                              ' The flag and the arc's visibility are set in the same dispatcher
                              ' call so they agree.
                              _isVisible = isVisible
                              _track.IsVisible = isVisible
                            End Sub)
    Return
  End Sub

End Class
