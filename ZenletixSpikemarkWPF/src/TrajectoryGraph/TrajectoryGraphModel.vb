' Turns one point-to-point move into WPF drawing data for a speed-versus-time graph. DrawGraph
' stores the move parameters and asks TrajectoryCalculation for the top speed, total time and both
' ramp times. It then sets the X and Y scales, applies the available width and raises change
' notifications on a dispatcher. Every geometry and label property is recomputed from the stored
' values each time it is read, so bound elements redraw only when NotifyChanged or a scale setter
' raises their names. TopOfGraphTransform flips speeds so that zero sits on the x axis at y 160
' and max motor speed sits at y 10, and XScale places times to the right of x 40.
Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace TrajectoryGraph
    ''' <summary>
    ''' All coordinates are fixed canvas pixels. The plot spans x 40 to 40 + GraphWidth and y 10 to
    ''' 160, and the dimension lines and labels lie below it, between y 160 and 180.
    ''' </summary>
    Public Class TrajectoryGraphModel
        Inherits BaseViewModel

        ''' <summary>
        ''' Y position of the plot's top edge, which is the height that max motor speed maps to.
        ''' </summary>
        Private Const TOP_OF_GRAPH As Double = 10
        ''' <summary>
        ''' X position of the y axis; every plotted time is offset from here.
        ''' </summary>
        Private Const LEFT_OF_GRAPH As Double = 40
        ''' <summary>
        ''' Right margin that GraphWidth removes from the incoming width, together with
        ''' LEFT_OF_GRAPH.
        ''' </summary>
        Private Const RIGHT_OF_GRAPH As Double = 60
        ''' <summary>
        ''' Plot height in pixels; TOP_OF_GRAPH + MAX_Y = 160 is the baseline that the x axis and
        ''' zero speed share.
        ''' </summary>
        Private Const MAX_Y As Double = 150
        Private Const LEFT_OF_LINE_OFFSET As Double = 29
        Private Const CURSOR_LINE_Y_EXTENSION As Double = 30
        ''' <summary>
        ''' Used both as the drop of dimension text below MAX_Y and as how far the decel dimension
        ''' line reaches past the plot's right edge.
        ''' </summary>
        Private Const DIMENSIONAL_Y_TEXT_OFFSET As Double = 12
        Private Const DIMENSIONAL_Y_LINE_OFFSET As Double = 20
        ''' <summary>
        ''' Small gap that keeps arrows and labels off the lines they mark.
        ''' </summary>
        Private Const TEXT_PADDING As Double = 0.3

        Private _startPosition As Double
        Private _targetPosition As Double
        Private _targetSpeed As Double
        Private _accel As Double
        Private _decel As Double
        Private _maxSpeed As Double = 0
        Private _topSpeed As Double = 0
        Private _totalTime As Double = 0
        Private _accelRampTime As Double = 0
        Private _decelRampTime As Double = 0
        ''' <summary>
        ''' Abort time after DrawGraph divides it by 1000; non-positive input is clamped to 0.
        ''' </summary>
        Private _slzAbortTime As Double = -1
        Private _slzAbortSpeed As Double = 0.0
        ''' <summary>
        ''' When True, DrawGraph keeps the current XScale and YScale instead of fitting them to the
        ''' new move.
        ''' </summary>
        Private _isExternallyScaled As Boolean = False
        Private _graphColor As Brush
        ''' <summary>
        ''' Holds the time span stretched across the plot width, not pixels per unit. The XScale
        ''' setter never stores zero, so the getter's division is always defined.
        ''' </summary>
        Private _xScale As Double = 0.001
        ''' <summary>
        ''' Pixels per speed unit, stored by the YScale setter as MAX_Y divided by the value it is
        ''' given.
        ''' </summary>
        Private _yScale As Double = 0.001
        ''' <summary>
        ''' Drawable width after both margins are removed.
        ''' </summary>
        Private _graphWidth As Double = 230.0
        Private _doesSLZAbort As Boolean = False

        Public Sub New(startPosition As Double, targetPosition As Double, speed As Double, accel As Double, decel As Double, maxMotorSpeed As Double, graphWidth As Double, graphHeight As Double, slzAbortTime As Double, slzAbortSpeed As Double)
            ' Only a NullReferenceException falls back to the fixed brush, for example when
            ' Application.Current is Nothing outside a running WPF application.
            Try
                _graphColor = CType(Application.Current.FindResource("SpeedUnitsBackgroundBrush"), Brush)
            Catch e As NullReferenceException
                _graphColor = System.Windows.Media.Brushes.CornflowerBlue
            End Try
            ' The full calculation runs once at construction; later moves reuse the instance by
            ' calling DrawGraph again.
            DrawGraph(startPosition, targetPosition, speed, accel, decel, maxMotorSpeed, graphWidth, graphHeight, slzAbortTime, slzAbortSpeed)
        End Sub

        ''' <summary>
        ''' Fixed from y 5 to 160, slightly above the plot top, and independent of the data, which
        ''' is why NotifyChanged never raises it.
        ''' </summary>
        Public ReadOnly Property YAxisPoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim topOfAxisPoint As New Point(LEFT_OF_GRAPH, 5)
                Dim bottomOfAxisPoint As New Point(LEFT_OF_GRAPH, 160)
                points.Add(topOfAxisPoint)
                points.Add(bottomOfAxisPoint)
                Return points
            End Get
        End Property

        ''' <summary>
        ''' Sits on the zero-speed baseline, and its length follows GraphWidth.
        ''' </summary>
        Public ReadOnly Property XAxisPoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim leftOfAxisPoint As New Point(LEFT_OF_GRAPH, 160)
                Dim rightOfAxisPoint As New Point(LEFT_OF_GRAPH + GraphWidth, 160)
                points.Add(leftOfAxisPoint)
                points.Add(rightOfAxisPoint)
                Return points
            End Get
        End Property

        ''' <summary>
        ''' Trapezoidal profile: baseline, then up to top speed, then level, then back down to the
        ''' baseline at total time. With width 230, total time 2, accel ramp 0.5 and decel ramp 0.4,
        ''' the x values are 40, 97.5, 132 and 270.
        ''' </summary>
        Public ReadOnly Property GraphPoints As PointCollection
            Get
                Dim pointCollection As New PointCollection
                Dim startPoint As New Point(LEFT_OF_GRAPH, TopOfGraphTransform(0))
                Dim acceleratePoint As New Point(LEFT_OF_GRAPH + _accelRampTime * XScale, TopSpeedTranslation)
                ' The level section ends where deceleration starts, at total time minus the decel
                ' ramp time.
                Dim decelerateStartPoint As New Point(LEFT_OF_GRAPH + (_totalTime - _decelRampTime) * XScale, TopSpeedTranslation)
                Dim endPoint As New Point(LEFT_OF_GRAPH + _totalTime * XScale, TopOfGraphTransform(0))
                pointCollection.Add(startPoint)
                pointCollection.Add(acceleratePoint)
                pointCollection.Add(decelerateStartPoint)
                pointCollection.Add(endPoint)
                Return pointCollection
            End Get
        End Property

        Public Property GraphColor As Brush
            Get
                Return _graphColor
            End Get
            Set
                _graphColor = value
                NotifyPropertyChanged(NameOf(GraphColor))
            End Set
        End Property

        ''' <summary>
        ''' Horizontal line at TOP_OF_GRAPH, the height YScale gives to max motor speed, across the
        ''' whole plot width.
        ''' </summary>
        Public ReadOnly Property GraphTargetSpeedLinePoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim topOfLinePoint As New Point(LEFT_OF_GRAPH, TOP_OF_GRAPH)
                Dim leftOfLinePoint As New Point(LEFT_OF_GRAPH + GraphWidth, TOP_OF_GRAPH)
                points.Add(topOfLinePoint)
                points.Add(leftOfLinePoint)
                Return points
            End Get
        End Property

        ''' <summary>
        ''' Leader from the y axis to the end of the accel ramp at top-speed height, linking the
        ''' speed label on the axis to the curve.
        ''' </summary>
        Public ReadOnly Property GraphSpeedLinePoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim leftOfLinePoint As New Point(LEFT_OF_GRAPH, TopSpeedTranslation)
                Dim rightOfLinePoint As New Point(LEFT_OF_GRAPH + _accelRampTime * XScale, TopSpeedTranslation)
                points.Add(leftOfLinePoint)
                points.Add(rightOfLinePoint)
                Return points
            End Get
        End Property

        ''' <summary>
        ''' Vertical marker from the top-speed level down to 180. It crosses the axis at 160 and the
        ''' dimension line at 170.
        ''' </summary>
        Public ReadOnly Property GraphAccelRampLinePoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim topOfLinePoint As New Point(AccelRampTranslation, TopSpeedTranslation)
                Dim bottomOfLinePoint As New Point(AccelRampTranslation, 180)
                points.Add(topOfLinePoint)
                points.Add(bottomOfLinePoint)
                Return points
            End Get
        End Property

        Public ReadOnly Property GraphDecelRampLinePoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim topOfLinePoint As New Point(DecelRampTranslation, TopSpeedTranslation)
                Dim bottomOfLinePoint As New Point(DecelRampTranslation, 180)
                points.Add(topOfLinePoint)
                points.Add(bottomOfLinePoint)
                Return points
            End Get
        End Property

        ''' <summary>
        ''' Accel dimension line at y 170. It starts at x 28, left of the axis, and ends at the
        ''' accel ramp marker.
        ''' </summary>
        Public ReadOnly Property AccelDimensionLinePoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim leftOfLinePoint As New Point(28, 170)
                Dim rightOfLinePoint As New Point(AccelRampTranslation, 170)
                points.Add(leftOfLinePoint)
                points.Add(rightOfLinePoint)
                Return points
            End Get
        End Property

        ''' <summary>
        ''' Runs from the decel start marker to 12 pixels past the plot's right edge, which leaves
        ''' room for the right arrow.
        ''' </summary>
        Public ReadOnly Property DecelDimensionLinePoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim leftOfLinePoint As New Point(DecelRampTranslation, 170)
                Dim rightOfLinePoint = New Point(GraphWidth + LEFT_OF_GRAPH + DIMENSIONAL_Y_TEXT_OFFSET, 170)
                points.Add(leftOfLinePoint)
                points.Add(rightOfLinePoint)
                Return points
            End Get
        End Property

        ''' <summary>
        ''' Short tick below the axis origin that connects the x axis to the accel dimension line.
        ''' </summary>
        Public ReadOnly Property AccelDimensionXCursorLinePoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim topOfLinePoint As New Point(LEFT_OF_GRAPH, 160)
                Dim bottomOfLinePoint As New Point(LEFT_OF_GRAPH, 170)
                points.Add(topOfLinePoint)
                points.Add(bottomOfLinePoint)
                Return points
            End Get
        End Property

        ''' <summary>
        ''' Matching tick at the right end of the x axis.
        ''' </summary>
        Public ReadOnly Property DecelDimensionXCursorLinePoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim topOfLinePoint As New Point(LEFT_OF_GRAPH + GraphWidth, 160)
                Dim bottomOfLinePoint As New Point(LEFT_OF_GRAPH + GraphWidth, 170)
                points.Add(topOfLinePoint)
                points.Add(bottomOfLinePoint)
                Return points
            End Get
        End Property

        Public ReadOnly Property AccelDimensionLeftArrow As PointCollection
            Get
                ' 40.3 is LEFT_OF_GRAPH + TEXT_PADDING, so the arrow tip sits just right of the y
                ' axis.
                Return DrawLeftArrow(40.3, 170, 4)
            End Get
        End Property

        Public ReadOnly Property AccelDimensionRightArrow As PointCollection
            Get
                Return DrawRightArrow(AccelRampTranslation + TEXT_PADDING, 170, 4)
            End Get
        End Property

        Public ReadOnly Property DecelDimensionLeftArrow As PointCollection
            Get
                ' Tip placed at the decel start marker plus padding, the same x that
                ' DecelStartTimeTextTranslation gives.
                Return DrawLeftArrow(DecelStartTimeTextTranslation, 170, 4)
            End Get
        End Property

        Public ReadOnly Property DecelDimensionRightArrow As PointCollection
            Get
                Return DrawRightArrow(LEFT_OF_GRAPH + GraphWidth + TEXT_PADDING, 170, 4)
            End Get
        End Property

        ''' <summary>
        ''' Builds a closed triangle: the tip, two back corners size pixels to the right and size
        ''' above and below, then the tip again so the outline closes. DrawLeftArrow(40.3, 170, 4)
        ''' gives (40.3,170), (44.3,166), (44.3,174), (40.3,170).
        ''' </summary>
        Private Function DrawLeftArrow(pointX As Double, centerY As Double, size As Double) As PointCollection
            Dim pointCollection = New PointCollection()
            Dim mainPoint As New Point(pointX, centerY)
            Dim topPoint As New Point(pointX + size, centerY - size)
            Dim bottomPoint As New Point(pointX + size, centerY + size)
            Dim endPoint As New Point(pointX, centerY)
            pointCollection.Add(mainPoint)
            pointCollection.Add(topPoint)
            pointCollection.Add(bottomPoint)
            pointCollection.Add(endPoint)
            Return pointCollection
        End Function

        ''' <summary>
        ''' Mirror of DrawLeftArrow: the back corners lie size pixels to the left, so the tip points
        ''' right.
        ''' </summary>
        Private Function DrawRightArrow(pointX As Double, centerY As Double, size As Double) As PointCollection
            Dim pointCollection = New PointCollection()
            Dim mainPoint As New Point(pointX, centerY)
            Dim topPoint As New Point(pointX - size, centerY - size)
            Dim bottomPoint As New Point(pointX - size, centerY + size)
            Dim endPoint As New Point(pointX, centerY)
            pointCollection.Add(mainPoint)
            pointCollection.Add(topPoint)
            pointCollection.Add(bottomPoint)
            pointCollection.Add(endPoint)
            Return pointCollection
        End Function

        Public ReadOnly Property TopSpeedTranslation As Double
            Get
                ' Example: top speed 1500 with YScale 0.05 gives 75 pixels, and the flip gives y
                ' 10 + 150 - 75 = 85.
                Return TopOfGraphTransform(_topSpeed * YScale)
            End Get
        End Property

        Public ReadOnly Property AccelRampTranslation As Double
            Get
                ' X of the end of the accel ramp, for example 40 + 0.5 * 115 = 97.5.
                Return LEFT_OF_GRAPH + _accelRampTime * XScale
            End Get
        End Property

        Public ReadOnly Property DecelRampTranslation As Double
            Get
                ' X where deceleration begins, measured back from total time by the decel ramp
                ' time.
                Return LEFT_OF_GRAPH + (_totalTime - _decelRampTime) * XScale
            End Get
        End Property

        Public ReadOnly Property AccelRampTextTranslation As Double
            Get
                Dim textOffset As Integer

                ' Ramp times of 10 or more push the label 30 pixels left of the marker, and
                ' shorter ones push it 20 pixels.
                If (_accelRampTime >= TOP_OF_GRAPH) Then
                    textOffset = 30
                Else
                    textOffset = 20
                End If

                ' Example: ramp 0.5 with XScale 115 gives 97.5 - 0.3 - 20 = 77.2, which puts the
                ' text left of the marker.
                Return (LEFT_OF_GRAPH + _accelRampTime * XScale) - TEXT_PADDING - textOffset
            End Get
        End Property

        Public ReadOnly Property DecelRampTextTranslation As Double
            Get
                ' Places the decel label past the end of the curve, beyond the 12-pixel overhang
                ' of the decel dimension line.
                Return LEFT_OF_GRAPH + _totalTime * XScale + DIMENSIONAL_Y_TEXT_OFFSET + TEXT_PADDING
            End Get
        End Property

        Public ReadOnly Property TotalTimeTextTranslation() As Double
            Get
                ' 0.6 is two TEXT_PADDING steps to the right of the curve's end point.
                Return LEFT_OF_GRAPH + _totalTime * XScale + 0.6
            End Get
        End Property

        Public ReadOnly Property TotalTimeTextTopTranslation() As Double
            Get
                Return MAX_Y
            End Get
        End Property

        Public ReadOnly Property DecelStartTimeTextTranslation() As Double
            Get
                Return LEFT_OF_GRAPH + (_totalTime - _decelRampTime) * XScale + TEXT_PADDING
            End Get
        End Property


        Public ReadOnly Property TopSpeedTextTranslation() As Double
            Get
                ' Top of the top-speed label sits just below the top-speed line.
                Return TopSpeedTranslation + TEXT_PADDING
            End Get
        End Property

        Public ReadOnly Property DimensionTextTopTranslation() As Double
            Get
                ' 150 + 12 = 162, a row between the x axis and the dimension lines.
                Return MAX_Y + DIMENSIONAL_Y_TEXT_OFFSET
            End Get
        End Property

        Public ReadOnly Property AbsoluteTimeTextTopTranslation() As Double
            Get
                ' Fixed row for absolute time labels, just below the dimension lines at 170.
                Return 175
            End Get
        End Property

        Public ReadOnly Property DisplayTargetSpeed() As String
            Get
                ' The custom pattern groups thousands and keeps two decimals with at least one
                ' integer digit. 1234.5 becomes "1,234.50" and 0 becomes "0.00", with separators
                ' following the current culture.
                Return Format(_targetSpeed, "###,###,###,##0.00")
            End Get
        End Property

        Public ReadOnly Property DisplayMaxSpeed() As String
            Get
                Return Format(_maxSpeed, "###,###,###,##0.00")
            End Get
        End Property

        Public ReadOnly Property DisplayTopSpeed() As String
            Get
                Return Format(_topSpeed, "###,###,###,##0.00")
            End Get
        End Property

        Public ReadOnly Property DisplayAccelRampTime() As String
            Get
                Return Format(_accelRampTime, "###,###,###,##0.00")
            End Get
        End Property

        Public ReadOnly Property DisplayDecelRampTime() As String
            Get
                Return Format(_decelRampTime, "###,###,###,##0.00")
            End Get
        End Property

        Public ReadOnly Property DisplayStartDecelRampTime() As String
            Get
                ' Time at which deceleration starts, the same value that DecelRampTranslation
                ' plots.
                Return Format(_totalTime - _decelRampTime, "###,###,###,##0.00")
            End Get
        End Property

        Public ReadOnly Property DisplayTotalTime() As String
            Get
                Return Format(_totalTime, "###,###,###,##0.00")
            End Get
        End Property

        Public ReadOnly Property ShouldDisplaySpeed As Visibility
            Get
                ' When top speed matches max speed, compared through Doubles.AreEqual with 0.001,
                ' the top-speed level lies on the TOP_OF_GRAPH line, so the separate speed label
                ' is collapsed.
                If Doubles.AreEqual(_topSpeed, _maxSpeed, 0.001) Then
                    Return Visibility.Collapsed
                End If
                Return Visibility.Visible
            End Get
        End Property

        Public Property XScale As Double
            Get
                ' Pixels per time unit, computed on each read. Width 230 over a span of 2 gives
                ' 115, so the result follows later GraphWidth changes without rescaling.
                Return GraphWidth / _xScale
            End Get
            Set(value As Double)
                ' A zero value is ignored and the previous span stays, so a move with zero total
                ' time keeps the earlier horizontal scale.
                If Doubles.IsZero(value) Then Exit Property
                _xScale = value
                NotifyPropertyChanged(NameOf(XScale))
            End Set
        End Property

        Private Sub CalculateXScale()
        End Sub

        Public Property YScale As Double
            Get
                Return _yScale
            End Get
            Set(value As Double)
                If Doubles.IsZero(value) Then Exit Property
                ' Stores pixels per unit rather than the value itself. Max speed 3000 gives 0.05,
                ' so a speed of 3000 reaches exactly 150 pixels, the top of the plot.
                _yScale = MAX_Y / value
                NotifyPropertyChanged(NameOf(YScale))
            End Set
        End Property

        Public Property GraphWidth As Double
            Set(value As Double)
                ' Removes both margins: an incoming width of 330 leaves 230 for the plot. A width
                ' of exactly 100 reduces to zero and is ignored.
                value = value - LEFT_OF_GRAPH - RIGHT_OF_GRAPH
                If Doubles.IsZero(value) Then Exit Property
                _graphWidth = value
                ' Raises all derived properties, because nearly every x coordinate depends on the
                ' width; this lets a width change alone redraw the graph.
                NotifyChanged()
            End Set
            Get
                Return _graphWidth
            End Get
        End Property

        Public ReadOnly Property DoesSLZAbort As Boolean
            Get
                Return _doesSLZAbort
            End Get
        End Property

        ''' <summary>
        ''' Outline of the region after the abort time and above the abort speed. It goes down the
        ''' abort line from the plot top to abort-speed height, across to the right edge, then back
        ''' up to the top.
        ''' </summary>
        Public ReadOnly Property SLZAbortPoints As PointCollection
            Get
                Dim points As New PointCollection
                Dim topPoint As New Point(LEFT_OF_GRAPH + _slzAbortTime * XScale, TOP_OF_GRAPH)
                Dim bottomPoint As New Point(LEFT_OF_GRAPH + _slzAbortTime * XScale, TopOfGraphTransform(_slzAbortSpeed * YScale))
                Dim leftPoint As New Point(LEFT_OF_GRAPH + GraphWidth, TopOfGraphTransform(_slzAbortSpeed * YScale))
                Dim rightPoint As New Point(LEFT_OF_GRAPH + GraphWidth, TOP_OF_GRAPH)
                points.Add(topPoint)
                points.Add(bottomPoint)
                points.Add(leftPoint)
                points.Add(rightPoint)
                Return points
            End Get
        End Property

        Public ReadOnly Property SLZAbortLabel As String
            Get
                ' One decimal place, unlike the two used by the trajectory labels.
                Return Format(_slzAbortTime, "###,###,###,##0.0")
            End Get
        End Property

        Public ReadOnly Property SLZAbortSpeedLabel As String
            Get
                Return Format(_slzAbortSpeed, "###,###,###,##0.0")
            End Get
        End Property

        Public ReadOnly Property SLZAbortTextTranslation As Double
            Get
                ' Two TEXT_PADDING steps (0.6 pixels) to the right of the abort line.
                Return (LEFT_OF_GRAPH + _slzAbortTime * XScale) + TEXT_PADDING + TEXT_PADDING
            End Get
        End Property

        Public ReadOnly Property SLZAbortTextTopTranslation As Double
            Get
                ' Vertically centred in the plot: 10 + 150 / 2 = 85.
                Return TOP_OF_GRAPH + MAX_Y / 2
            End Get
        End Property

        Public ReadOnly Property SLZAbortSpeedTextTopTranslation As Double
            Get
                Return TopOfGraphTransform(_slzAbortSpeed * YScale)
            End Get
        End Property

        Public ReadOnly Property SLZAbortSpeedYCursor As PointCollection
            Get
                Dim points As New PointCollection
                ' Horizontal cursor from the y axis to the abort line at abort-speed height.
                Dim leftOfLinePoint As New Point(LEFT_OF_GRAPH, TopOfGraphTransform(_slzAbortSpeed * YScale))
                Dim rightOfLinePoint As New Point(LEFT_OF_GRAPH + _slzAbortTime * XScale, TopOfGraphTransform(_slzAbortSpeed * YScale))
                points.Add(leftOfLinePoint)
                points.Add(rightOfLinePoint)
                Return points
            End Get
        End Property

        Public ReadOnly Property SLZAbortSpeedXCursor As PointCollection
            Get
                Dim points As New PointCollection
                ' Vertical cursor from the abort point down to the dimension row at 170.
                Dim topOfLinePoint As New Point(LEFT_OF_GRAPH + _slzAbortTime * XScale, TopOfGraphTransform(_slzAbortSpeed * YScale))
                Dim bottomOfLinePoint As New Point(LEFT_OF_GRAPH + _slzAbortTime * XScale, 170)
                points.Add(topOfLinePoint)
                points.Add(bottomOfLinePoint)
                Return points
            End Get
        End Property

        ''' <summary>
        ''' Must run before the properties mean anything, because it fills every field that they
        ''' read.
        ''' </summary>
        Public Sub DrawGraph(startPosition As Double, targetPosition As Double, speed As Double, accel As Double, decel As Double, maxMotorSpeed As Double, graphWidth As Double, graphHeight As Double, slzAbortTimeMS As Double, slzAbortSpeed As Double)
            _startPosition = startPosition
            _targetPosition = targetPosition
            _targetSpeed = speed
            _accel = accel
            _decel = decel
            _maxSpeed = maxMotorSpeed
            ' The abort time is divided by 1000 before XScale places it. 1500 becomes 1.5. Zero or
            ' negative input becomes 0 and turns DoesSLZAbort off.
            _slzAbortTime = slzAbortTimeMS / 1000
            If (_slzAbortTime <= 0) Then
                _slzAbortTime = 0
                _doesSLZAbort = False
            Else
                _doesSLZAbort = True
            End If
            _slzAbortSpeed = slzAbortSpeed
            ' Top speed is computed first because the total time and both ramp times are derived
            ' from it.
            _topSpeed = TrajectoryCalculation.CalculateTopSpeed(_startPosition, _targetPosition, _targetSpeed, _accel, _decel, 0, 0, False)
            _totalTime = TrajectoryCalculation.CalculateTotalRunningTime(_startPosition, _targetPosition, _topSpeed, _accel, _decel)
            ' The arguments are mirrored: the accel ramp goes from 0 up to top speed, and the
            ' decel ramp from top speed down to 0.
            _accelRampTime = TrajectoryCalculation.CalculateRampTime(_topSpeed, _accel, 0)
            _decelRampTime = TrajectoryCalculation.CalculateRampTime(0, _decel, _topSpeed)
            If Not _isExternallyScaled Then
                ' XScale stores the total time as the span, so the whole move fills the plot
                ' width. YScale maps max motor speed to the plot top.
                XScale = _totalTime
                YScale = _maxSpeed
            End If
            ' Me. is required because Visual Basic names ignore case, so a bare graphWidth here
            ' would refer to the parameter. The setter then removes the margins.
            Me.GraphWidth = graphWidth
            ' Raised explicitly because the GraphWidth setter returns early, without notifying,
            ' when the width reduces to zero.
            NotifyChanged()
        End Sub

        ''' <summary>
        ''' Flips a pixel height into canvas y, which grows downward. 0 gives 160, 150 gives 10 and
        ''' 75 gives 85.
        ''' </summary>
        Private Function TopOfGraphTransform(number As Double) As Double
            Return TOP_OF_GRAPH + (MAX_Y - number)
        End Function

        Private Sub NotifyChanged()
            ' Notifications go through a dispatcher so that bound WPF elements read the new values
            ' on the dispatcher's thread, even when DrawGraph is called from another thread.
            Dim dispatcher = GetADispatcher()
            Dim action As Action = Sub()
                                       NotifyPropertyChanged(NameOf(GraphPoints))
                                       NotifyPropertyChanged(NameOf(XAxisPoints))
                                       NotifyPropertyChanged(NameOf(GraphTargetSpeedLinePoints))
                                       NotifyPropertyChanged(NameOf(GraphSpeedLinePoints))
                                       NotifyPropertyChanged(NameOf(GraphAccelRampLinePoints))
                                       NotifyPropertyChanged(NameOf(GraphDecelRampLinePoints))
                                       NotifyPropertyChanged(NameOf(AccelDimensionLinePoints))
                                       NotifyPropertyChanged(NameOf(DecelDimensionLinePoints))
                                       NotifyPropertyChanged(NameOf(AccelDimensionXCursorLinePoints))
                                       NotifyPropertyChanged(NameOf(DecelDimensionXCursorLinePoints))
                                       NotifyPropertyChanged(NameOf(AccelDimensionLeftArrow))
                                       NotifyPropertyChanged(NameOf(DecelDimensionLeftArrow))
                                       NotifyPropertyChanged(NameOf(AccelDimensionRightArrow))
                                       NotifyPropertyChanged(NameOf(DecelDimensionRightArrow))
                                       NotifyPropertyChanged(NameOf(TopSpeedTranslation))
                                       NotifyPropertyChanged(NameOf(AccelRampTranslation))
                                       NotifyPropertyChanged(NameOf(DecelRampTranslation))
                                       NotifyPropertyChanged(NameOf(AccelRampTextTranslation))
                                       NotifyPropertyChanged(NameOf(DecelRampTextTranslation))
                                       NotifyPropertyChanged(NameOf(TotalTimeTextTranslation))
                                       NotifyPropertyChanged(NameOf(TotalTimeTextTopTranslation))
                                       NotifyPropertyChanged(NameOf(TopSpeedTextTranslation))
                                       NotifyPropertyChanged(NameOf(DecelStartTimeTextTranslation))
                                       NotifyPropertyChanged(NameOf(DimensionTextTopTranslation))
                                       NotifyPropertyChanged(NameOf(AbsoluteTimeTextTopTranslation))
                                       NotifyPropertyChanged(NameOf(DisplayTopSpeed))
                                       NotifyPropertyChanged(NameOf(DisplayMaxSpeed))
                                       NotifyPropertyChanged(NameOf(DisplayTargetSpeed))
                                       NotifyPropertyChanged(NameOf(DisplayAccelRampTime))
                                       NotifyPropertyChanged(NameOf(DisplayDecelRampTime))
                                       NotifyPropertyChanged(NameOf(DisplayStartDecelRampTime))
                                       NotifyPropertyChanged(NameOf(DisplayTotalTime))
                                       NotifyPropertyChanged(NameOf(ShouldDisplaySpeed))
                                       NotifyPropertyChanged(NameOf(DoesSLZAbort))
                                       NotifyPropertyChanged(NameOf(SLZAbortPoints))
                                       NotifyPropertyChanged(NameOf(SLZAbortLabel))
                                       NotifyPropertyChanged(NameOf(SLZAbortTextTranslation))
                                       NotifyPropertyChanged(NameOf(SLZAbortTextTopTranslation))
                                       NotifyPropertyChanged(NameOf(SLZAbortSpeedLabel))
                                       NotifyPropertyChanged(NameOf(SLZAbortSpeedTextTopTranslation))
                                       NotifyPropertyChanged(NameOf(SLZAbortSpeedYCursor))
                                       NotifyPropertyChanged(NameOf(SLZAbortSpeedXCursor))
                                   End Sub

            ' Invoke is synchronous: the caller waits until every notification has been raised on
            ' the dispatcher's thread.
            dispatcher.Invoke(action)
        End Sub

    End Class
End Namespace
