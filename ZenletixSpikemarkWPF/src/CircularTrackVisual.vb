' Builds a circular track from a tube arc, a box marker for the start and a sphere marker for the
' end, all held in one ModelVisual3D that Track returns. Each marker is first pushed out to the
' radius along X and then rotated about Y by its position angle, so SetRadius only has to change
' one shared translate. Position and direction changes go through OnPositionsChanged. It turns the
' start and end positions into the arc's start angle and span, negates the marker angles when the
' direction is inverted, and applies both on the dispatcher.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Color
Imports Ab3d.Visuals
Public Class CircularTrackVisual
    Inherits TrackVisualBase

    Private _track As TubeVisual3D
    Private _startMarker As BoxVisual3D
    Private _endMarker As SphereVisual3D
    Private _radiusTranslateTransform As TranslateTransform3D
    Private _startMarkerRotateTransform As RotateTransform3D
    Private _endMarkerRotateTransform As RotateTransform3D
    ''' <summary>
    ''' Multiplier of 1 or -1 applied to the marker angles; it is -1 when the direction is inverted,
    ''' so a position of 30 rotates a marker by -30 degrees.
    ''' </summary>
    Private _rotationModifier As Double
    Private _isInverted As Boolean

    ''' <summary>
    ''' Shared by every instance, so both markers of all circular tracks use the same green material
    ''' object; UpdateMaterial replaces only the tube's material.
    ''' </summary>
    Private Shared _markerMaterial As Material = New DiffuseMaterial(New SolidColorBrush(Windows.Media.Colors.ForestGreen))

    Private _visualGroup As ModelVisual3D

    Public Overrides ReadOnly Property Track As ModelVisual3D
        Get
            Return _visualGroup
        End Get
    End Property

    Sub New(startPostion As Double, endPositon As Double, Transform As Transform3D,
                   Optional invertDirection As Boolean = False, Optional radius As Double = 1)

        _transform = Transform
        _isInverted = invertDirection

        If invertDirection Then
            _rotationModifier = -1
        Else
            _rotationModifier = 1
        End If

        _startPosition = startPostion
        _endPosition = endPositon

        _track = New TubeVisual3D()

        ' The tube wall extends TRACK_HEIGHT on each side of the radius, so it is centred on the
        ' circle the markers are placed on.
        _track.InnerRadius = radius - TRACK_HEIGHT
        _track.OuterRadius = radius + TRACK_HEIGHT
        _track.Height = TRACK_HEIGHT
        _track.BottomCenterPosition = New Point3D(0, 0, 0)
        _track.Material = New DiffuseMaterial(New SolidColorBrush(Windows.Media.Colors.CornflowerBlue))
        _track.IsVisible = True
        _track.Segments = CalculateDynamicSegments(radius)
        ' Update segments based on radius

        _startMarker = New BoxVisual3D()
        _startMarker.CenterPosition = New Point3D(0, 0, 0)
        _startMarker.Size = New Size3D(TRACK_MARKER_SIZE, TRACK_MARKER_SIZE, TRACK_MARKER_SIZE)
        _startMarker.Material = _markerMaterial
        _startMarker.IsVisible = True

        _endMarker = New SphereVisual3D()
        _endMarker.Radius = 0.30000000000000004
        _endMarker.CenterPosition = New Point3D(0, 0, 0)
        _endMarker.Material = _markerMaterial
        _endMarker.IsVisible = True

        ' The 90 degree turn about Y applies to the tube only; the markers get their angles from
        ' their own rotate transforms.
        _track.Transform = New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), 90))
        ' One translate instance is added to both marker groups, so changing its OffsetX in
        ' SetRadius moves both markers together.
        _radiusTranslateTransform = New TranslateTransform3D(radius, 0, 0)

        _startMarkerRotateTransform = New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), _startPosition))
        _endMarkerRotateTransform = New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), _endPosition))

        ' Children apply in order: the marker is first moved out to the radius on X, then rotated
        ' about the Y axis through the origin, which sweeps it along the circle to its angle.
        Dim startMarkerTransformGroup As New Transform3DGroup()
        startMarkerTransformGroup.Children.Add(_radiusTranslateTransform)
        startMarkerTransformGroup.Children.Add(_startMarkerRotateTransform)
        _startMarker.Transform = startMarkerTransformGroup

        Dim endMarkerTransformGroup As New Transform3DGroup()
        endMarkerTransformGroup.Children.Add(_radiusTranslateTransform)
        endMarkerTransformGroup.Children.Add(_endMarkerRotateTransform)
        _endMarker.Transform = endMarkerTransformGroup

        ' Create a ModelVisual3D to hold the children
        _visualGroup = New ModelVisual3D()

        ' Add the track, startMarker, and endMarker to the ModelVisual3D
        _visualGroup.Children.Add(_track)
        _visualGroup.Children.Add(_startMarker)
        _visualGroup.Children.Add(_endMarker)

        ' A Nothing transform leaves the whole group where it was built.
        If _transform IsNot Nothing Then
            _visualGroup.Transform = _transform
        End If

        ' Until this runs, the tube has no start angle or span set, and the markers carry the raw
        ' positions without the direction multiplier.
        OnPositionsChanged()

    End Sub



    ''' <summary>
    ''' Going through OnPositionsChanged updates the multiplier and the arc together, so markers and
    ''' arc flip direction as one.
    ''' </summary>
    Public Sub ToggleInvertedDirection(isInverted As Boolean)
        _isInverted = isInverted
        _rotationModifier = If(isInverted, -1, 1)

        OnPositionsChanged()
    End Sub

    ''' <summary>
    ''' Keeps the tube wall TRACK_HEIGHT either side of the new radius and moves both markers
    ''' through the shared translate; the angles are left as they are.
    ''' </summary>
    Public Sub SetRadius(radius As Double)
        _track.InnerRadius = radius - TRACK_HEIGHT
        _track.OuterRadius = radius + TRACK_HEIGHT
        _track.Segments = CalculateDynamicSegments(radius) ' Update segments based on radius
        _radiusTranslateTransform.OffsetX = radius

    End Sub

    ''' <summary>
    ''' Both colour overloads end in UpdateMaterial, so only the tube is recoloured and the markers
    ''' keep the shared material.
    ''' </summary>
    Public Overrides Sub UpdateColor(color As Windows.Media.Color)
        UpdateColor(New SolidColorBrush(color))
    End Sub
    Public Overrides Sub UpdateColor(color As SolidColorBrush)
        UpdateMaterial(New DiffuseMaterial(color))
    End Sub
    Public Overrides Sub UpdateMaterial(material As Material)
        GetADispatcher().Invoke(Sub()
                                    _track.Material = material
                                End Sub)
    End Sub

    ''' <summary>
    ''' Clockwise is passed as the opposite of inverted. Example: start 30 and end 120, not
    ''' inverted, give StartAngle 30, EndAngle 90 and markers at 30 and 120. Inverted, they give
    ''' StartAngle 240, EndAngle 90 and markers at -30 and -120.
    ''' </summary>
    Protected Overrides Sub OnPositionsChanged()
        Dim rotationValues = CalculatePositionsWithinCircle(_startPosition, _endPosition, Not _isInverted)
        Dim modifiedStartPosition As Double = _startPosition * _rotationModifier
        Dim modifiedEndPosition As Double = _endPosition * _rotationModifier

        ' Invoke runs synchronously on the dispatcher's thread, so the visuals are updated before
        ' this method returns.
        GetADispatcher().Invoke(Sub()
                                    _track.StartAngle = rotationValues.Item1
                                    _track.EndAngle = rotationValues.Item2 ' Updated to reflect actual rotation angle

                                    _startMarkerRotateTransform.Rotation = New AxisAngleRotation3D(Ab3d.Common.Constants.YAxis, modifiedStartPosition)
                                    _endMarkerRotateTransform.Rotation = New AxisAngleRotation3D(Ab3d.Common.Constants.YAxis, modifiedEndPosition)
                                End Sub)
    End Sub


    Public Overrides Sub ToggleVisibility(isVisible As Boolean)
        GetADispatcher().Invoke(Sub()
                                    _isVisible = isVisible
                                    _track.IsVisible = isVisible
                                    _startMarker.IsVisible = isVisible
                                    _endMarker.IsVisible = isVisible
                                End Sub)
    End Sub


    ''' <summary>
    ''' Returns a start angle and the absolute span between the positions, which is used as
    ''' EndAngle. The full-circle case is taken only when the gap is above 360, so a gap of exactly
    ''' 360 keeps the computed start.
    ''' </summary>
    Private Function CalculatePositionsWithinCircle(startPos As Double, endPos As Double, clockwiseRotation As Boolean) As Tuple(Of Double, Double)
        If Math.Abs(startPos - endPos) > 360 Then
            ' If the difference exceeds 360 degrees, consider it a full circle
            Return New Tuple(Of Double, Double)(0, 360)
        Else
            ' Check for clockwise rotation and calculate accordingly
            Dim calculatedStartPosition = If(clockwiseRotation, startPos, 360 - endPos)
            Dim calculatedEndPosition = Math.Abs(startPos - endPos)
            Return New Tuple(Of Double, Double)(calculatedStartPosition, calculatedEndPosition)
        End If
    End Function

    ''' <summary>
    ''' Four segments per unit of radius, clamped to 10 to 100. Radius 1 gives 10, radius 5 gives 20
    ''' and radius 30 gives 100.
    ''' </summary>
    Private Function CalculateDynamicSegments(radius As Double) As Integer
        ' Define base number of segments
        Dim baseSegments As Integer = 0
        ' Increase segments based on radius for smooth appearance
        baseSegments = CInt(radius * 4)
        ' Ensure a minimum number of segments for smaller circles
        Return Math.Max(10, Math.Min(100, baseSegments)) ' Minimum 10, Maximum 100 segments
    End Function


End Class
