' Plots frequency, current and voltage against position for a motor movement's drive statistics on
' a WPF Canvas, with one shared position axis and three vertical axes side by side. The
' constructor copies the movement into a private cue and fixes the device rectangle. Load passes
' that cue to the playback manager and starts stats logging on the drive. SelectNewDriveHistory
' then picks one history list and calls MakeGraph, which rebuilds the matrices, redraws everything
' and keeps the device-space points that DrawMouseCursor searches. Zoom and cursor calls show
' nothing until a history has been selected.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Models
    Public Class DriveStatsGraph
        Inherits ViewModels.BaseViewModel

        'STYLES
        Private Const STROKE_WIDTH As Double = 0.5
        Private Const AXIS_STROKE_WIDTH As Double = 0.25
        Private Const AXIS_FONT_SIZE As Double = 3
        Private Const X_AXIS_OFFSET As Double = 0
        Private Const FREQUENCY_AXIS_OFFSET As Double = 0
        ''' <summary>
        ''' The vertical axis offsets shift each axis left of the plot edge in device units, so the
        ''' frequency, current and voltage axes sit 8 units apart. X_AXIS_OFFSET and
        ''' X_AXIS_TEXT_OFFSET, by contrast, are used as world y values in the frequency scale.
        ''' </summary>
        Private Const CURRENT_AXIS_OFFSET As Double = -8
        Private Const VOLTAGE_AXIS_OFFSET As Double = -16
        Private Const X_AXIS_TEXT_OFFSET As Double = 2
        Private Const FREQUENCY_AXIS_TEXT_OFFSET As Double = 3
        Private Const CURRENT_AXIS_TEXT_OFFSET As Double = -5
        Private Const VOLTAGE_AXIS_TEXT_OFFSET As Double = -13
        ''' <summary>
        ''' Each zoom factor is three things at once: the starting top of its axis, the amount one
        ''' zoom step adds or removes, and the lowest top ZoomGraphIn allows. For example, frequency
        ''' starts at 70 and becomes 140 after one ZoomGraphOut.
        ''' </summary>
        Private Const FREQUENCY_ZOOM_FACTOR As Double = 70
        Private Const CURRENT_ZOOM_FACTOR As Double = 20
        Private Const VOLTAGE_ZOOM_FACTOR As Double = 250
        ''' <summary>
        ''' These are resource keys, not brushes. SetResourceReference looks them up from the
        ''' element's resources, so the colours follow whatever dictionary supplies these keys.
        ''' </summary>
        Private ReadOnly _xAxisBrushStr As String = "SecondaryForegroundBrush"
        Private ReadOnly _frequencyBrushStr As String = "SuccessBrush"
        Private ReadOnly _currentBrushStr As String = "WarningBrush"
        Private ReadOnly _voltageBrushStr As String = "InfoBrush"
        Private ReadOnly _mouseBrushStr As String = "PrimaryForegroundBrush"
        Private _linkStateOnLoad As Boolean

        'WORLD COORDINATES
        Private Const X_TIC As Double = 1
        ''' <summary>
        ''' Y_TIC is half the height of an x-axis tick, in frequency world units, so tick length on
        ''' screen changes with the frequency zoom.
        ''' </summary>
        Private Const Y_TIC As Double = 0.5
        Private Const DEVICE_MARGIN As Double = 10
        ''' <summary>
        ''' The world x range defaults to 0..130, but MakeGraph replaces it with the selected run's
        ''' position span. All three quantities share this range, so one device x means the same
        ''' position on every curve.
        ''' </summary>
        Private _worldXMin As Double = 0
        Private _worldXMax As Double = 130
        Private _frequencyWorldYMin As Double = 0
        Private _currentWorldYMin As Double = 0
        Private _voltageWorldYMin As Double = 0
        Private _frequencyWorldYMax As Double = FREQUENCY_ZOOM_FACTOR
        Private _currentWorldYMax As Double = CURRENT_ZOOM_FACTOR
        Private _voltageWorldYMax As Double = VOLTAGE_ZOOM_FACTOR
        ''' <summary>
        ''' _xStep (10) both pads the position span on each side and spaces the x-axis ticks. The y
        ''' steps set tick spacing per quantity; for example, 70 / 5 gives 14 frequency ticks at the
        ''' default zoom.
        ''' </summary>
        Private _xStep As Double = DEVICE_MARGIN
        Private _frequencyYStep As Double = 5
        Private _currentYStep As Double = 1
        Private _voltageYStep As Double = DEVICE_MARGIN

        'DEVICE COORDINATES
        Private _deviceXMin As Double
        Private _deviceXMax As Double
        Private _deviceYMin As Double
        Private _deviceYMax As Double

        'MATRICIES
        Private _frequencyWorldToDeviceMatrix As Matrix
        Private _deviceToFrequencyWorldMatrix As Matrix

        Private _currentWorldToDeviceMatrix As Matrix
        Private _deviceToCurrentWorldMatrix As Matrix

        Private _voltageWorldToDeviceMatrix As Matrix
        Private _deviceToVoltageWorldMatrix As Matrix

        'POINTS
        Private _frequencyPoints As PointCollection
        Private _currentPoints As PointCollection
        Private _voltagePoints As PointCollection

        'paths for zooming in on point on graph
        Private _mouseLine As Shapes.Path
        Private _frequencyPointPath As Shapes.Path
        Private _currentPointPath As Shapes.Path
        Private _voltagePointPath As Shapes.Path
        Private _legendPath As Shapes.Path
        Private _positionLabel As System.Windows.Controls.Label
        Private _frequencyLabel As System.Windows.Controls.Label
        Private _currentLabel As System.Windows.Controls.Label
        Private _voltageLabel As System.Windows.Controls.Label
        Private _positionDataLabel As System.Windows.Controls.Label
        Private _frequencyDataLabel As System.Windows.Controls.Label
        Private _currentDataLabel As System.Windows.Controls.Label
        Private _voltageDataLabel As System.Windows.Controls.Label

        'DrStat History
        Private _localHistory As List(Of ZENLETIX.SpikemarkCore.DriveStats)

        Private _statsGraph As System.Windows.Controls.Canvas
        Private _pbManager As ZENLETIX.SpikemarkCore.PlaybackManager
        Private _localCue As ZENLETIX.SpikemarkCore.Cue
        Private _graphTitle As String
        ''' <summary>
        ''' Change notification is raised only when the text actually differs.
        ''' </summary>
        Public Property GraphTitle() As String
            Get
                Return _graphTitle
            End Get
            Set(ByVal value As String)
                If _graphTitle <> value Then
                    _graphTitle = value
                    NotifyPropertyChanged("GraphTitle")
                End If
            End Set
        End Property

        Private _localMovement As ZENLETIX.SpikemarkCore.Movements.MotorMovement
        ''' <summary>
        ''' The comparison is by reference, so assigning the same object again raises no
        ''' notification.
        ''' </summary>
        Public Property LocalMovement() As ZENLETIX.SpikemarkCore.Movements.MotorMovement
            Get
                Return _localMovement
            End Get
            Set(ByVal value As ZENLETIX.SpikemarkCore.Movements.MotorMovement)
                If Not _localMovement Is value Then
                    _localMovement = value
                    NotifyPropertyChanged("LocalMovement")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Builds a private copy of the movement. A new cue numbered 0 gets a go trigger on the
        ''' first playback, and that trigger's executee is cast to a Sequence. A new step on it then
        ''' receives a motor movement for the same motor, with settings copied from the argument.
        ''' The title uses the cue number of the original movement's head, not the local cue's 0.
        ''' </summary>
        Sub New(ByVal pbManager As ZENLETIX.SpikemarkCore.PlaybackManager, ByVal movement As ZENLETIX.SpikemarkCore.Movements.MotorMovement, ByVal graph As System.Windows.Controls.Canvas)
            _pbManager = pbManager
            _statsGraph = graph
            _localCue = New ZENLETIX.SpikemarkCore.Cue(0)
            ' Playbacks(0) must exist and the trigger's executee must be a Sequence, or the cast
            ' fails.
            Dim seq As ZENLETIX.SpikemarkCore.Sequence = CType(_localCue.AddNewPlaybackGoTrigger(_pbManager.Playbacks(0)).Executee, ZENLETIX.SpikemarkCore.Sequence)
            Dim seqstep As ZENLETIX.SpikemarkCore.SequenceStep = seq.AddNewSequenceStep
            LocalMovement = seqstep.AddNewMotorMovement(movement.Motor)
            LocalMovement.CopyFrom(movement)
            Dim c As ZENLETIX.SpikemarkCore.Cue = movement.GetHead
            GraphTitle = String.Format("{0} Cue {1}", LocalMovement.Motor.Name, c.CueNumber)

            ' The device rectangle leaves 30 units on the left for the three axes and their
            ' labels, 10 on the right and top, and 20 at the bottom for the rotated x labels
            ' (CURRENT_ZOOM_FACTOR reused as a size). Width and Height are read from the
            ' properties, not the rendered size, so they must be set explicitly. On a 200 x 120
            ' canvas the plot spans x 30..190 and y 10..100.
            _deviceXMin = 30 'space for labels
            _deviceXMax = _statsGraph.Width - DEVICE_MARGIN
            _deviceYMin = DEVICE_MARGIN 'space for labels
            _deviceYMax = _statsGraph.Height - CURRENT_ZOOM_FACTOR 'space for labels
            ' Initial matrices use the default world ranges, so conversions work before any
            ' history is selected.
            BuildMatrices()
        End Sub

        ''' <summary>
        ''' Loads the private cue into the playback manager first, then asks the motor's drive to
        ''' log statistics for the local movement.
        ''' </summary>
        Public Sub Load()
            _pbManager.LoadCue(_localCue)
            LocalMovement.Motor.Drive.LogStats(LocalMovement)
        End Sub

        ''' <summary>
        ''' An index outside MovementStats is ignored silently, and the current graph stays as it
        ''' is.
        ''' </summary>
        Public Sub SelectNewDriveHistory(ByVal index As Integer)
            If index >= 0 AndAlso index <= LocalMovement.MovementStats.Count - 1 Then
                ' _localHistory is the plotted run. It stays Nothing until a valid index arrives,
                ' and MakeGraph draws nothing while it is Nothing.
                Me._localHistory = LocalMovement.MovementStats.Item(index)
                MakeGraph()
            End If
        End Sub

        ''' <summary>
        ''' Adds one zoom factor to each vertical maximum, so larger values fit: frequency 70 -&gt;
        ''' 140, current 20 -&gt; 40, voltage 250 -&gt; 500.
        ''' </summary>
        Public Sub ZoomGraphOut()
            _frequencyWorldYMax += FREQUENCY_ZOOM_FACTOR
            _currentWorldYMax += CURRENT_ZOOM_FACTOR
            _voltageWorldYMax += VOLTAGE_ZOOM_FACTOR
            MakeGraph()
        End Sub

        Public Sub ZoomGraphIn()
            _frequencyWorldYMax -= FREQUENCY_ZOOM_FACTOR
            _currentWorldYMax -= CURRENT_ZOOM_FACTOR
            _voltageWorldYMax -= VOLTAGE_ZOOM_FACTOR
            ' The clamp keeps each range at least one zoom factor tall, so the y span never
            ' reaches zero and BuildMatrices never divides by it. For example, 70 - 70 = 0 is
            ' raised back to 70.
            _frequencyWorldYMax = If(_frequencyWorldYMax < FREQUENCY_ZOOM_FACTOR, FREQUENCY_ZOOM_FACTOR, _frequencyWorldYMax)
            _currentWorldYMax = If(_currentWorldYMax < CURRENT_ZOOM_FACTOR, CURRENT_ZOOM_FACTOR, _currentWorldYMax)
            _voltageWorldYMax = If(_voltageWorldYMax < VOLTAGE_ZOOM_FACTOR, VOLTAGE_ZOOM_FACTOR, _voltageWorldYMax)
            MakeGraph()
        End Sub

        ''' <summary>
        ''' Snaps the cursor to the nearest plotted sample and shows its position, frequency,
        ''' current and voltage. It does nothing until MakeGraph has filled the point collections.
        ''' </summary>
        Public Sub DrawMouseCursor(ByVal currentCoordinates As Point)
            If Not _frequencyPoints Is Nothing AndAlso Not _currentPoints Is Nothing AndAlso Not _voltagePoints Is Nothing Then
                'funky LINQ to determine which point in those data structures
                'the mouse is close to
                Dim lstCursorDistance As List(Of Double) = _frequencyPoints.Select(Function(point) Math.Abs((currentCoordinates - point).Length)).ToList
                ' Nearness is the device-space distance to the frequency curve only, and
                ' IndexOf(Min) picks the first sample on a tie. The same index is reused for
                ' current and voltage because MakeGraph fills all three collections in one loop,
                ' in the same order.
                Dim idx As Integer = lstCursorDistance.IndexOf(lstCursorDistance.Min)
                ' The inverse matrices turn device points back into world values. X is the same
                ' position for all three quantities; y is each quantity in its own units.
                Dim wpointFrequency As Point = FrequencyToWorldPoint(_frequencyPoints(idx))
                Dim wpointCurrent As Point = CurrentToWorldPoint(_currentPoints(idx))
                Dim wpointVoltage As Point = VoltageToWorldPoint(_voltagePoints(idx))

                ' Overlays from the previous call are removed first so repeated mouse moves don't
                ' stack copies. The Contains checks cover the first call and canvases already
                ' cleared by MakeGraph.
                If _statsGraph.Children.Contains(_mouseLine) Then _statsGraph.Children.Remove(_mouseLine)
                If _statsGraph.Children.Contains(_frequencyPointPath) Then _statsGraph.Children.Remove(_frequencyPointPath)
                If _statsGraph.Children.Contains(_currentPointPath) Then _statsGraph.Children.Remove(_currentPointPath)
                If _statsGraph.Children.Contains(_voltagePointPath) Then _statsGraph.Children.Remove(_voltagePointPath)
                If _statsGraph.Children.Contains(_legendPath) Then _statsGraph.Children.Remove(_legendPath)
                If _statsGraph.Children.Contains(_positionLabel) Then _statsGraph.Children.Remove(_positionLabel)
                If _statsGraph.Children.Contains(_frequencyLabel) Then _statsGraph.Children.Remove(_frequencyLabel)
                If _statsGraph.Children.Contains(_currentLabel) Then _statsGraph.Children.Remove(_currentLabel)
                If _statsGraph.Children.Contains(_voltageLabel) Then _statsGraph.Children.Remove(_voltageLabel)
                If _statsGraph.Children.Contains(_positionDataLabel) Then _statsGraph.Children.Remove(_positionDataLabel)
                If _statsGraph.Children.Contains(_frequencyDataLabel) Then _statsGraph.Children.Remove(_frequencyDataLabel)
                If _statsGraph.Children.Contains(_currentDataLabel) Then _statsGraph.Children.Remove(_currentDataLabel)
                If _statsGraph.Children.Contains(_voltageDataLabel) Then _statsGraph.Children.Remove(_voltageDataLabel)

                Dim mouseLineGeometryGroup As New Media.GeometryGroup
                ' The vertical line sits at the sample's position and spans the full frequency
                ' range, which is the whole plot height for every quantity.
                mouseLineGeometryGroup.Children.Add(New Media.LineGeometry(FrequencyToDevicePoint(New Point(wpointFrequency.X, _frequencyWorldYMin)), FrequencyToDevicePoint(New Point(wpointFrequency.X, _frequencyWorldYMax))))
                _mouseLine = New Shapes.Path With {.StrokeThickness = AXIS_STROKE_WIDTH}
                _mouseLine.SetResourceReference(Shapes.Path.StrokeProperty, _mouseBrushStr)
                _mouseLine.Data = mouseLineGeometryGroup

                Dim frequencyPointGeometryGroup As New Media.GeometryGroup
                ' Markers are circles of radius 1 device unit, stroked and filled with the curve's
                ' brush.
                frequencyPointGeometryGroup.Children.Add(New Media.EllipseGeometry(FrequencyToDevicePoint(wpointFrequency), 1, 1))
                _frequencyPointPath = New Shapes.Path With {.StrokeThickness = AXIS_STROKE_WIDTH}
                _frequencyPointPath.SetResourceReference(Shapes.Path.StrokeProperty, _frequencyBrushStr)
                _frequencyPointPath.SetResourceReference(Shapes.Path.FillProperty, _frequencyBrushStr)
                _frequencyPointPath.Data = frequencyPointGeometryGroup

                Dim currentPointGeometryGroup As New Media.GeometryGroup
                currentPointGeometryGroup.Children.Add(New Media.EllipseGeometry(CurrentToDevicePoint(wpointCurrent), 1, 1))
                _currentPointPath = New Shapes.Path With {.StrokeThickness = AXIS_STROKE_WIDTH}
                _currentPointPath.SetResourceReference(Shapes.Path.StrokeProperty, _currentBrushStr)
                _currentPointPath.SetResourceReference(Shapes.Path.FillProperty, _currentBrushStr)
                _currentPointPath.Data = currentPointGeometryGroup

                Dim voltagePointGeometryGroup As New Media.GeometryGroup
                voltagePointGeometryGroup.Children.Add(New Media.EllipseGeometry(VoltageToDevicePoint(wpointVoltage), 1, 1))
                _voltagePointPath = New Shapes.Path With {.StrokeThickness = AXIS_STROKE_WIDTH}
                _voltagePointPath.SetResourceReference(Shapes.Path.StrokeProperty, _voltageBrushStr)
                _voltagePointPath.SetResourceReference(Shapes.Path.FillProperty, _voltageBrushStr)
                _voltagePointPath.Data = voltagePointGeometryGroup

                Dim legendGeometryGroup As New Media.GeometryGroup
                ' The legend box is anchored at the plot's top-right corner (max position, max
                ' frequency), shifted 21 left and 9 up, and is 30 x 23. It is transparent, so it
                ' only occupies space.
                Dim legendPoint As Point = FrequencyToDevicePoint(New Point(_worldXMax, _frequencyWorldYMax))
                legendPoint.X -= 21
                legendPoint.Y -= 9
                legendGeometryGroup.Children.Add(New Media.RectangleGeometry(New Rect(legendPoint, New Size(30, 23))))
                _legendPath = New Shapes.Path With {.StrokeThickness = AXIS_STROKE_WIDTH}
                _legendPath.Stroke = Brushes.Transparent
                _legendPath.Fill = Brushes.Transparent
                _legendPath.Data = legendGeometryGroup

                _statsGraph.Children.Add(_mouseLine)
                _statsGraph.Children.Add(_legendPath)

                ' Captions are right-aligned ending 1 unit left of the corner; values are
                ' left-aligned starting 10 units left of it. Rows start 5 units above the corner
                ' and step down 5 units each: position, frequency, current, voltage.
                Dim devicePoint As Point = FrequencyToDevicePoint(New Point(_worldXMax, _frequencyWorldYMax))
                devicePoint.X -= 1
                devicePoint.Y -= 5
                Dim positionLabelOrigin As Point = FrequencyToDevicePoint(New Point(_worldXMax, _frequencyWorldYMax))
                positionLabelOrigin.X -= DEVICE_MARGIN
                positionLabelOrigin.Y -= 5
                _positionLabel = DrawText(_statsGraph, "Position:", devicePoint, 3, HorizontalAlignment.Right, VerticalAlignment.Center, _mouseBrushStr)
                ' Values use two decimals; for example, 12.3456 shows as 12.35.
                _positionDataLabel = DrawText(_statsGraph, String.Format("{0:F2}", wpointFrequency.X), positionLabelOrigin, 3, HorizontalAlignment.Left, VerticalAlignment.Center, _mouseBrushStr)

                devicePoint.Y += 5
                positionLabelOrigin.Y += 5
                _frequencyLabel = DrawText(_statsGraph, "Frequency:", devicePoint, 3, HorizontalAlignment.Right, VerticalAlignment.Center, _frequencyBrushStr)
                _frequencyDataLabel = DrawText(_statsGraph, String.Format("{0:F2}", wpointFrequency.Y), positionLabelOrigin, 3, HorizontalAlignment.Left, VerticalAlignment.Center, _frequencyBrushStr)

                devicePoint.Y += 5
                positionLabelOrigin.Y += 5
                _currentLabel = DrawText(_statsGraph, "Current:", devicePoint, 3, HorizontalAlignment.Right, VerticalAlignment.Center, _currentBrushStr)
                _currentDataLabel = DrawText(_statsGraph, String.Format("{0:F2}", wpointCurrent.Y), positionLabelOrigin, 3, HorizontalAlignment.Left, VerticalAlignment.Center, _currentBrushStr)

                devicePoint.Y += 5
                positionLabelOrigin.Y += 5
                _voltageLabel = DrawText(_statsGraph, "Voltage:", devicePoint, 3, HorizontalAlignment.Right, VerticalAlignment.Center, _voltageBrushStr)
                _voltageDataLabel = DrawText(_statsGraph, String.Format("{0:F2}", wpointVoltage.Y), positionLabelOrigin, 3, HorizontalAlignment.Left, VerticalAlignment.Center, _voltageBrushStr)

                ' Markers are added last so they paint above the line, legend and text. Canvas
                ' children with equal ZIndex paint in insertion order.
                _statsGraph.Children.Add(_voltagePointPath)
                _statsGraph.Children.Add(_currentPointPath)
                _statsGraph.Children.Add(_frequencyPointPath)
            End If
        End Sub

        ''' <summary>
        ''' WPF Matrix Translate and Scale append to the existing transform. Each point is therefore
        ''' shifted by the world minimum, scaled, then moved to the device origin: device x = (x -
        ''' xmin) * scaleX + deviceXMin, and device y = (y - ymin) * scaleY + deviceYMax.
        ''' </summary>
        Private Sub BuildMatrices()
            _frequencyWorldToDeviceMatrix = Matrix.Identity
            _currentWorldToDeviceMatrix = Matrix.Identity
            _voltageWorldToDeviceMatrix = Matrix.Identity
            _frequencyWorldToDeviceMatrix.Translate(-_worldXMin, -_frequencyWorldYMin)
            _currentWorldToDeviceMatrix.Translate(-_worldXMin, -_currentWorldYMin)
            _voltageWorldToDeviceMatrix.Translate(-_worldXMin, -_voltageWorldYMin)

            ' scaleX is shared by all three quantities. For example, 160 device units over
            ' positions 2..98 gives 160 / 96 ≈ 1.67 per position unit.
            Dim scaleX As Double = (_deviceXMax - _deviceXMin) / (_worldXMax - _worldXMin)
            ' The y scale is negative because device y grows downward. With a 10..100 device band
            ' and frequency 0..70, the scale is -90 / 70 ≈ -1.29, so 35 Hz maps to 100 - 45 = 55.
            Dim frequencyScaleY As Double = (_deviceYMin - _deviceYMax) / (_frequencyWorldYMax - _frequencyWorldYMin)
            Dim currentScaleY As Double = (_deviceYMin - _deviceYMax) / (_currentWorldYMax - _currentWorldYMin)
            Dim voltageScaleY As Double = (_deviceYMin - _deviceYMax) / (_voltageWorldYMax - _voltageWorldYMin)

            _frequencyWorldToDeviceMatrix.Scale(scaleX, frequencyScaleY)
            _currentWorldToDeviceMatrix.Scale(scaleX, currentScaleY)
            _voltageWorldToDeviceMatrix.Scale(scaleX, voltageScaleY)
            _frequencyWorldToDeviceMatrix.Translate(_deviceXMin, _deviceYMax)
            _currentWorldToDeviceMatrix.Translate(_deviceXMin, _deviceYMax)
            _voltageWorldToDeviceMatrix.Translate(_deviceXMin, _deviceYMax)

            ' Matrix is a value type, so the assignment copies it and Invert changes only the
            ' copy, leaving the forward matrix intact. Invert needs non-zero scales, which the x
            ' padding and the zoom clamp provide.
            _deviceToFrequencyWorldMatrix = _frequencyWorldToDeviceMatrix
            _deviceToFrequencyWorldMatrix.Invert()
            _deviceToCurrentWorldMatrix = _currentWorldToDeviceMatrix
            _deviceToCurrentWorldMatrix.Invert()
            _deviceToVoltageWorldMatrix = _voltageWorldToDeviceMatrix
            _deviceToVoltageWorldMatrix.Invert()
        End Sub

        ''' <summary>
        ''' Each pair converts between one quantity's world units and canvas coordinates. The
        ''' world-to-device versions are used for drawing; the device-to-world versions read values
        ''' back for the cursor.
        ''' </summary>
        Private Function FrequencyToDevicePoint(ByVal frequencyWorldPoint As Point) As Point
            Return _frequencyWorldToDeviceMatrix.Transform(frequencyWorldPoint)
        End Function
        Private Function FrequencyToWorldPoint(ByVal frequencyDevicePoint As Point) As Point
            Return _deviceToFrequencyWorldMatrix.Transform(frequencyDevicePoint)
        End Function
        Private Function CurrentToDevicePoint(ByVal currentWorldPoint As Point) As Point
            Return _currentWorldToDeviceMatrix.Transform(currentWorldPoint)
        End Function
        Private Function CurrentToWorldPoint(ByVal currentDevicePoint As Point) As Point
            Return _deviceToCurrentWorldMatrix.Transform(currentDevicePoint)
        End Function
        Private Function VoltageToDevicePoint(ByVal voltageWorldPoint As Point) As Point
            Return _voltageWorldToDeviceMatrix.Transform(voltageWorldPoint)
        End Function
        Private Function VoltageToWorldPoint(ByVal voltageDevicePoint As Point) As Point
            Return _deviceToVoltageWorldMatrix.Transform(voltageDevicePoint)
        End Function

        ''' <summary>
        ''' Adds a label to the canvas so that location marks its left, centre or right edge and its
        ''' top, centre or bottom edge, as requested. Returns the Label so callers can remove it
        ''' later.
        ''' </summary>
        Private Function DrawText(ByVal can As System.Windows.Controls.Canvas, ByVal text As String, ByVal location As Point, ByVal font_size As Double, ByVal halign As HorizontalAlignment, ByVal valign As VerticalAlignment, ByVal txtColorBurhsString As String, Optional ByVal angle As Double = 0) As System.Windows.Controls.Label
            'Create a Controls.Label.
            Dim lblText As New System.Windows.Controls.Label
            Dim tblText As New System.Windows.Controls.TextBlock

            tblText.Text = text
            tblText.FontSize = font_size
            tblText.SetResourceReference(TextBlock.ForegroundProperty, txtColorBurhsString)
            lblText.Content = tblText

            can.Children.Add(lblText)

            'Rotate.
            If ZENLETIX.SpikemarkCore.Doubles.AreNotEqual(angle, 0, 0.001) Then
                ' Rotation applies only when the angle differs from 0 by more than 0.001. A
                ' LayoutTransform takes part in measuring, so DesiredSize below is the rotated
                ' bounding box.
                lblText.LayoutTransform = New RotateTransform(angle)
            End If
            ' Measuring with an unbounded size gives the label's natural size, needed for
            ' alignment before any layout pass has run.
            lblText.Measure(New Size(Double.MaxValue, Double.MaxValue))

            'Position.
            Dim X As Double = location.X
            ' For example, right alignment at x = 50 with a desired width of 20 puts the label's
            ' left edge at 30.
            If halign = HorizontalAlignment.Center Then
                X -= lblText.DesiredSize.Width / 2
            ElseIf halign = HorizontalAlignment.Right Then
                X -= lblText.DesiredSize.Width
            End If
            Canvas.SetLeft(lblText, X)

            Dim Y As Double = location.Y
            If valign = VerticalAlignment.Center Then
                Y -= lblText.DesiredSize.Height / 2
            ElseIf valign = VerticalAlignment.Bottom Then
                Y -= lblText.DesiredSize.Height
            End If
            Canvas.SetTop(lblText, Y)

            Return lblText
        End Function

        ''' <summary>
        ''' Draws one vertical axis at the left plot edge, shifted by axisOffset device units. It
        ''' adds a two-unit tick and a right-aligned number at every yStep up to maxWorld, and
        ''' centres the unit name 2 units above the top. Labels go straight onto the canvas; only
        ''' the line and ticks come back in the returned Path.
        ''' </summary>
        Private Function MakeVerticalAxis(ByVal worldToDevice As Matrix, ByVal minWorld As Double, ByVal maxWorld As Double, ByVal yStep As Double, ByVal axisBrushString As String, ByVal axisOffset As Double, ByVal axisTextOffset As Double, ByVal axisLabel As String) As Shapes.Path
            Dim pGeom As New Media.GeometryGroup

            Dim axisMinPt As Point = worldToDevice.Transform(New Point(_worldXMin, minWorld))
            Dim axisMaxPt As Point = worldToDevice.Transform(New Point(_worldXMin, maxWorld))
            axisMinPt.X += axisOffset
            axisMaxPt.X += axisOffset
            pGeom.Children.Add(New Media.LineGeometry(axisMinPt, axisMaxPt))

            ' Counting starts at yStep, so no tick or label appears at the minimum. With 0..20 and
            ' step 1, the current axis gets 20 ticks, 1 through 20, maxWorld included.
            Dim yPos As Double = yStep
            While yPos <= maxWorld
                Dim tickMinPt As Point = worldToDevice.Transform(New Point(_worldXMin, yPos))
                Dim tickMaxPt As Point = worldToDevice.Transform(New Point(_worldXMin, yPos))
                ' The tick runs from axisOffset - 1 to axisOffset + 1 relative to the plot edge,
                ' so it is centred on the shifted axis line.
                tickMinPt.X -= (1 - axisOffset)
                tickMaxPt.X += (1 + axisOffset)
                pGeom.Children.Add(New Media.LineGeometry(tickMinPt, tickMaxPt))

                Dim labelPoint As Point = worldToDevice.Transform(New Point(_worldXMin, yPos))
                ' The label's right edge sits axisTextOffset units from the unshifted plot edge,
                ' independent of axisOffset.
                labelPoint.X += axisTextOffset
                DrawText(_statsGraph, yPos.ToString, labelPoint, AXIS_FONT_SIZE, HorizontalAlignment.Right, VerticalAlignment.Center, axisBrushString)

                yPos += yStep
            End While

            Dim centerLabelPoint As Point = worldToDevice.Transform(New Point(_worldXMin, maxWorld))
            centerLabelPoint.X += axisOffset
            centerLabelPoint.Y -= 2
            DrawText(_statsGraph, axisLabel, centerLabelPoint, AXIS_FONT_SIZE, HorizontalAlignment.Center, VerticalAlignment.Center, axisBrushString)

            Dim axis As New Shapes.Path With {.StrokeThickness = AXIS_STROKE_WIDTH}
            axis.SetResourceReference(Shapes.Path.StrokeProperty, axisBrushString)
            axis.Data = pGeom
            Return axis
        End Function

        ''' <summary>
        ''' Draws the shared position axis along world y = axisOffset, with ticks Y_TIC above and
        ''' below and a label rotated 45 degrees at every xStep from minWorld through maxWorld. Tick
        ''' heights and label anchors are in the y units of whichever matrix is passed, so their
        ''' device size follows that quantity's zoom.
        ''' </summary>
        Private Function MakeHorizontalAxis(ByVal worldToDevice As Matrix, ByVal minWorld As Double, ByVal maxWorld As Double, ByVal xStep As Double, ByVal axisBrushString As String, ByVal axisOffset As Double, ByVal axisTextOffset As Double) As Shapes.Path
            Dim pGeom As New Media.GeometryGroup
            pGeom.Children.Add(New Media.LineGeometry(worldToDevice.Transform(New Point(minWorld, axisOffset)), worldToDevice.Transform(New Point(maxWorld, axisOffset))))

            ' Ticks start at minWorld itself. For a padded span of 2..98 they fall at 2, 12, ...
            ' 92, and the end is ticked only if it lands on a step.
            Dim xPos As Double = minWorld
            While xPos <= maxWorld
                'draw the tick
                Dim tickMinPt As New Point(xPos, -Y_TIC + axisOffset)
                Dim tickMaxPt As New Point(xPos, Y_TIC + axisOffset)
                pGeom.Children.Add(New Media.LineGeometry(worldToDevice.Transform(tickMinPt), worldToDevice.Transform(tickMaxPt)))

                'draw the text
                DrawText(_statsGraph, xPos.ToString, worldToDevice.Transform(New Point(xPos, axisTextOffset)), AXIS_FONT_SIZE, HorizontalAlignment.Center, VerticalAlignment.Top, axisBrushString, 45)

                xPos += xStep
            End While

            Dim axis As New Shapes.Path With {.StrokeThickness = AXIS_STROKE_WIDTH}
            axis.SetResourceReference(Shapes.Path.StrokeProperty, axisBrushString)
            axis.Data = pGeom
            Return axis
        End Function

        ''' <summary>
        ''' Redraws everything for the selected run: clears the canvas, refits the x range, rebuilds
        ''' the matrices, then draws axes and curves. It reads the first and last entries, so the
        ''' history must hold at least one sample.
        ''' </summary>
        Private Sub MakeGraph()
            If Not _localHistory Is Nothing Then
                ' Clearing removes every child, including cursor overlays and axis labels from
                ' earlier draws.
                _statsGraph.Children.RemoveRange(0, _statsGraph.Children.Count)

                ' The position range comes only from the first and last samples, floored and
                ' ceiled. For example, 12.3 and 87.6 give 12..88, which padding by _xStep widens
                ' to 2..98. Min and Max let this work for runs in either direction.
                _worldXMin = Math.Floor(Math.Min(_localHistory(0).Position, _localHistory(_localHistory.Count - 1).Position))
                _worldXMax = Math.Ceiling(Math.Max(_localHistory(0).Position, _localHistory(_localHistory.Count - 1).Position))

                _worldXMin -= _xStep
                _worldXMax += _xStep
                ' The matrices must be rebuilt after the x range changes and before any point is
                ' transformed.
                BuildMatrices()
                ' The frequency matrix serves the x axis because all three matrices share the x
                ' mapping; only the axis's y placement is in frequency units.
                Dim xAxis As Shapes.Path = MakeHorizontalAxis(_frequencyWorldToDeviceMatrix, _worldXMin, _worldXMax, _xStep, _xAxisBrushStr, X_AXIS_OFFSET, X_AXIS_TEXT_OFFSET)
                Dim frequencyLeftAxis As Shapes.Path = MakeVerticalAxis(_frequencyWorldToDeviceMatrix, _frequencyWorldYMin, _frequencyWorldYMax, _frequencyYStep, _frequencyBrushStr, FREQUENCY_AXIS_OFFSET, FREQUENCY_AXIS_TEXT_OFFSET, "Hz")
                Dim currentLeftAxis As Shapes.Path = MakeVerticalAxis(_currentWorldToDeviceMatrix, _currentWorldYMin, _currentWorldYMax, _currentYStep, _currentBrushStr, CURRENT_AXIS_OFFSET, CURRENT_AXIS_TEXT_OFFSET, "A")
                Dim voltageLeftAxis As Shapes.Path = MakeVerticalAxis(_voltageWorldToDeviceMatrix, _voltageWorldYMin, _voltageWorldYMax, _voltageYStep, _voltageBrushStr, VOLTAGE_AXIS_OFFSET, VOLTAGE_AXIS_TEXT_OFFSET, "V")

                ' These collections hold the device-space samples that DrawMouseCursor searches,
                ' so they are replaced on every redraw.
                _frequencyPoints = New Media.PointCollection
                _currentPoints = New Media.PointCollection
                _voltagePoints = New Media.PointCollection
                ' Each sample adds one point to each collection in the same order, which keeps the
                ' indexes aligned for DrawMouseCursor.
                For Each stats As ZENLETIX.SpikemarkCore.DriveStats In _localHistory
                    _frequencyPoints.Add(FrequencyToDevicePoint(New Point(stats.Position, stats.Frequency)))
                    _currentPoints.Add(CurrentToDevicePoint(New Point(stats.Position, stats.Current)))
                    _voltagePoints.Add(VoltageToDevicePoint(New Point(stats.Position, stats.Voltage)))
                Next

                Dim polyFrequency As New Shapes.Polyline With {.StrokeThickness = STROKE_WIDTH}
                ' Path.StrokeProperty is the inherited Shape.StrokeProperty, so it applies to a
                ' Polyline as well.
                polyFrequency.SetResourceReference(Shapes.Path.StrokeProperty, _frequencyBrushStr)
                ' The polyline shares the field's collection, so the drawn curve and the cursor
                ' search use the same points.
                polyFrequency.Points = _frequencyPoints

                Dim polyCurrent As New Shapes.Polyline With {.StrokeThickness = STROKE_WIDTH}
                polyCurrent.SetResourceReference(Shapes.Path.StrokeProperty, _currentBrushStr)
                polyCurrent.Points = _currentPoints

                Dim polyVoltage As New Shapes.Polyline With {.StrokeThickness = STROKE_WIDTH}
                polyVoltage.SetResourceReference(Shapes.Path.StrokeProperty, _voltageBrushStr)
                polyVoltage.Points = _voltagePoints

                ' Insertion order sets painting order: x axis, then the voltage, current and
                ' frequency curves, with the vertical axis lines on top. Their labels were already
                ' added by DrawText while the axes were built, so they sit beneath all of these.
                _statsGraph.Children.Add(xAxis)
                _statsGraph.Children.Add(polyVoltage)
                _statsGraph.Children.Add(polyCurrent)
                _statsGraph.Children.Add(polyFrequency)
                _statsGraph.Children.Add(voltageLeftAxis)
                _statsGraph.Children.Add(currentLeftAxis)
                _statsGraph.Children.Add(frequencyLeftAxis)
            End If
        End Sub

    End Class
End Namespace
