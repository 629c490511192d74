' Draws a straight track as a unit line from the origin along X, stretched by a scale transform
' and then placed by an optional outer transform. The scale factor is EndPosition minus
' StartPosition on the axis chosen at construction, so start 2 and end 7 give a scale of 5. The
' transform group instance lives as long as the object and only its children are rebuilt, so the
' line keeps the same Transform reference when the outer transform changes.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Color
Imports Ab3d.Visuals
Public Class StraightLineTrackModel
    Inherits TrackVisualBase

    Private _track As LineVisual3D
    Private _scaleTransform As ScaleTransform3D
    Private _transformGroup As Transform3DGroup

    Public Overrides ReadOnly Property Track As ModelVisual3D
        Get
            Return _track
        End Get
    End Property

    Public Sub New(startPosition As Double, endPosition As Double, Transform As Transform3D, axis As Axis)
        _startPosition = startPosition
        _endPosition = endPosition
        ' This must exist before OnPositionsChanged, which writes the scale into it.
        _scaleTransform = New ScaleTransform3D(1, 1, 1)
        _axis = axis
        OnPositionsChanged()
        _transform = Transform

        _transformGroup = New Transform3DGroup()
        BuildTransformGroup()

        _track = New LineVisual3D() With {
            .StartPosition = New Point3D(0, 0, 0),
            .EndPosition = New Point3D(1, 0, 0),
            .LineThickness = 3,
            .LineColor = Windows.Media.Colors.CornflowerBlue,
            .Transform = _transformGroup
        }

        _isVisible = True
        _track.IsVisible = True
    End Sub

    Public Overrides Sub UpdateColor(color As Windows.Media.Color)
        GetADispatcher().Invoke(Sub()
                                    _track.LineColor = color
                                End Sub)
    End Sub
    Public Overrides Sub UpdateColor(color As SolidColorBrush)
        UpdateColor(color.Color)
    End Sub

    Public Overrides Sub UpdateMaterial(material As Media3D.Material)
    End Sub

    ''' <summary>
    ''' References are compared, so passing the current instance does no rebuild; a different
    ''' instance replaces the outer transform on the dispatcher.
    ''' </summary>
    Public Overrides Sub UpdateTransform(newTransform As Media3D.Transform3D)
        If _transform IsNot newTransform Then
            GetADispatcher().Invoke(Sub()
                                        _transform = newTransform
                                        BuildTransformGroup()
                                    End Sub)
        End If
    End Sub

    Protected Overrides Sub OnPositionsChanged()
        ' An end below the start gives a negative scale, which mirrors the line back through the
        ' origin.
        Dim scale As Double = EndPosition - StartPosition
        UpdateScaleTransform(scale)
    End Sub

    Public Overrides Sub ToggleVisibility(isVisible As Boolean)
        GetADispatcher.Invoke(Sub()
                                  _isVisible = isVisible
                                  _track.IsVisible = isVisible
                              End Sub)
    End Sub

    Private Sub UpdateScaleTransform(Scale As Double)
        Select Case _axis

            Case Axis.X
                _scaleTransform.ScaleX = Scale
            Case Axis.Y
                _scaleTransform.ScaleY = Scale
            Case Axis.Z
                _scaleTransform.ScaleZ = Scale
        End Select
    End Sub

    Private Sub ResetScaleTransform()
        _scaleTransform.ScaleX = 1
        _scaleTransform.ScaleY = 1
        _scaleTransform.ScaleZ = 1
    End Sub

    Private Sub BuildTransformGroup()
        If _transformGroup Is Nothing Then
            _transformGroup = New Transform3DGroup()
        Else
            ' Clearing and re-adding keeps the scale first and the outer transform last, so the
            ' line is stretched before it is placed.
            _transformGroup.Children.Clear()
        End If

        _transformGroup.Children.Add(_scaleTransform)
        If _transform IsNot Nothing Then
            _transformGroup.Children.Add(_transform)
        End If
    End Sub
End Class
