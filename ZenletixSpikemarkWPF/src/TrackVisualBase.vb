Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

''' <summary>
''' Base for track visuals. It holds the positions, axis and transform, and subclasses redraw in
''' OnPositionsChanged.
''' </summary>
Public MustInherit Class TrackVisualBase
  Implements ITrackVisual

  Protected Const TRACK_WIDTH As Double = 0.2
  Protected Const TRACK_HEIGHT As Double = 0.1
  ''' <summary>
  ''' Markers are three track widths, 0.2 * 3 = 0.6.
  ''' </summary>
  Protected Const TRACK_MARKER_SIZE As Double = TRACK_WIDTH * 3

  Public MustOverride ReadOnly Property Track As System.Windows.Media.Media3D.ModelVisual3D Implements ITrackVisual.Track
  Public MustOverride Sub ToggleVisibility(isVisible As Boolean) Implements ITrackVisual.ToggleVisibility


  Protected _transform As Media3D.Transform3D

  Protected _isVisible As Boolean
  Protected _startPosition As Double
  Protected _endPosition As Double
  Protected _axis As Axis

  ''' <summary>
  ''' Changes the track start and end positions by the specified distances or angles.
  ''' </summary>
  Protected MustOverride Sub OnPositionsChanged()

  ''' <summary>
  ''' Changes the color of the track
  ''' </summary>
  Public MustOverride Sub UpdateColor(color As Color) Implements ITrackVisual.UpdateColor
  ''' <summary>
  ''' Changes the color of the track
  ''' </summary>
  Public MustOverride Sub UpdateColor(color As SolidColorBrush) Implements ITrackVisual.UpdateColor
  ''' <summary>
  ''' Changes the material of the track
  ''' </summary>
  Public MustOverride Sub UpdateMaterial(material As Material) Implements ITrackVisual.UpdateMaterial


  ''' <summary>
  ''' Subclasses set the protected fields directly in their own constructors.
  ''' </summary>
  Protected Sub New()

  End Sub


  ''' <summary>
  ''' Start position of the Scenery object (in degrees or distance, depending on SceneryType).
  ''' </summary>
  Public Overridable Property StartPosition As Double Implements ITrackVisual.StartPosition
    Get
      Return _startPosition
    End Get
    Set(positionChange As Double)
      ' An equal value is ignored, so a redraw only happens on an exact change.
      If _startPosition <> positionChange Then
        _startPosition = positionChange
        OnStartPositionChanged()
      Else
        Return
      End If
    End Set
  End Property

  ''' <summary>
  ''' End position of the Scenery object (in degrees or distance, depending on SceneryType).
  ''' </summary>
  Public Overridable Property EndPosition As Double Implements ITrackVisual.EndPosition
    Get
      Return _endPosition
    End Get
    Set(positionChange As Double)
      If _endPosition <> positionChange Then
        _endPosition = positionChange
        OnEndPositionChanged()
      End If
    End Set
  End Property

  Public ReadOnly Property Axis As Axis Implements ITrackVisual.Axis
    Get
      Return _axis
    End Get
  End Property

  Public Overridable Sub UpdateTransform(newTransform As Transform3D) Implements ITrackVisual.UpdateTransform
    ' This is a reference comparison: setting the same instance again does nothing. If Track is
    ' not built yet, only the field is stored.
    If _transform IsNot newTransform Then
      _transform = newTransform
      If Track IsNot Nothing Then
        Track.Transform = newTransform
      End If
    End If
  End Sub

  ''' <summary>
  ''' Start and end both lead to OnPositionsChanged, so setting both triggers two redraws.
  ''' </summary>
  Protected Overridable Overloads Sub OnStartPositionChanged()
    OnPositionsChanged()
  End Sub

  Protected Overridable Overloads Sub OnEndPositionChanged()
    OnPositionsChanged()
  End Sub

  Public Overloads Shared Function GetADispatcher() As System.Windows.Threading.Dispatcher
    ' This requires a running WPF Application. Application.Current is Nothing otherwise, and this
    ' line throws.
    Return Application.Current.Dispatcher
  End Function

End Class
