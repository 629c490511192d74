' Computes a motion profile from start and target positions, speed, acceleration, deceleration and
' motor top speed, and exposes it as canvas coordinates for WPF bindings. DrawGraph runs
' TrajectoryCalculation for top speed, total time and both ramp times, derives the x and y scale
' factors, then raises PropertyChanged for every derived property. All geometry getters compute
' their points on each read from those fields, so a new DrawGraph call redraws everything. Time
' maps to x from 40 to 230 and speed maps to y from 160 up to 10, since canvas y grows downward.
Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore

Namespace Models
Public Class TrajectoryGraph
    Inherits ViewModels.BaseViewModel

    ''' <summary>
    ''' Speed values are flipped through TopOfGraphTransform, so a speed of zero sits at y 160 and a
    ''' scaled speed of MAX_Y sits at this y of 10.
    ''' </summary>
    Const TOP_OF_GRAPH As Double = 10
    Private Const LEFT_OF_GRAPH As Double = 40

    ''' <summary>
    ''' Time is stretched over MAX_X units right of LEFT_OF_GRAPH, so the end of the run lands at x
    ''' 230, the x used as a literal by the axis, target line, cursor and right arrow below.
    ''' </summary>
    Const MAX_X As Double = 190
    Const MAX_Y As Double = 150

    Const LEFT_OF_LINE_OFFSET As Double = 29
    Const CURSOR_LINE_Y_EXTENSION As Double = 30

    Const DIMENSIONAL_Y_TEXT_OFFSET As Double = 12
    Const DIMENSIONAL_Y_LINE_OFFSET As Double = 20

    Const TEXT_PADDING As Double = 0.3

    Private _startPosition As Double
    Private _targetPosition As Double
    Private _targetSpeed As Double
    Private _accel As Double
    Private _decel As Double
    Private _maxSpeed As Double

    Private _topSpeed As Double
    Private _totalTime As Double
    Private _accelRampTime As Double
    Private _decelRampTime As Double

    ''' <summary>
    ''' Pixels per second and per speed unit, set only in DrawGraph and read by every geometry
    ''' getter.
    ''' </summary>
    Private _xScale As Double
    Private _yScale As Double

    Private _graphColor As Brush

    Public Sub New(startPosition As Double, targetPosition As Double, speed As Double, accel As Double, decel As Double, maxMotorSpeed As Double)
        Try
            ' Only NullReferenceException is caught, which covers Application.Current being
            ' Nothing; then CornflowerBlue is used.
            _graphColor = CType(Application.Current.FindResource("SpeedUnitsBackgroundBrush"), Brush)
        Catch ex As NullReferenceException
            _graphColor = Brushes.CornflowerBlue
        End Try


        ' The constructor draws at once, so every bound property is valid before the view first
        ' reads it.
        DrawGraph(startPosition, targetPosition, speed, accel, decel, maxMotorSpeed)
    End Sub

    Public ReadOnly Property YAxisPoints() As PointCollection
        Get
            Dim collection As New PointCollection
            ' The y axis starts at y 5, five units above the top of the plot at TOP_OF_GRAPH, and
            ' ends on the x axis at 160.
            Dim Point1 As New Point(LEFT_OF_GRAPH, 5)
            Dim point2 As New Point(LEFT_OF_GRAPH, 160)

            collection.Add(Point1)
            collection.Add(point2)

            Return collection
        End Get
    End Property

    Public ReadOnly Property XAxisPoints() As PointCollection
        Get
            Dim collection As New PointCollection
            Dim point1 As New Point(LEFT_OF_GRAPH, 160)
            Dim point2 As New Point(230, 160)

            collection.Add(point1)
            collection.Add(point2)

            Return collection
        End Get
    End Property

    ''' <summary>
    ''' Four points trace the profile: zero speed at the start, top speed where the accel ramp ends,
    ''' top speed until the decel ramp begins, and zero at the total time. If the two ramp times add
    ''' up to the total time, the middle two points coincide and the shape is a triangle. Example:
    ''' total time 5 gives an x scale of 38, so an accel ramp of 1 puts the second point at x 78.
    ''' </summary>
    Public ReadOnly Property GraphPoints() As PointCollection
        Get
            Dim collection As New PointCollection
            Dim accelStart As New Point(LEFT_OF_GRAPH, TopOfGraphTransform(0))
            Dim accelToTarget As New Point(LEFT_OF_GRAPH + (_accelRampTime * _xScale), TopSpeedTranslation)
            Dim targetUntilDecel As New Point(LEFT_OF_GRAPH + ((_totalTime - _decelRampTime) * _xScale), TopSpeedTranslation)
            Dim decelToZero As New Point(LEFT_OF_GRAPH + (_totalTime * _xScale), TopOfGraphTransform(0))
            collection.Add(accelStart)
            collection.Add(accelToTarget)
            collection.Add(targetUntilDecel)
            collection.Add(decelToZero)

            Return collection
        End Get
    End Property

    Public Property GraphColor As Brush
        Get
            Return _graphColor
        End Get
        Set(value As Brush)
            _graphColor = value
            NotifyPropertyChanged("GraphColor")
        End Set
    End Property

    Public ReadOnly Property GraphTargetSpeedLinePoints() As PointCollection
        Get
            Dim collection As New PointCollection
            ' Drawn at TOP_OF_GRAPH, the y that a speed equal to _maxSpeed maps to after scaling.
            Dim point1 As New Point(LEFT_OF_GRAPH, TOP_OF_GRAPH)
            Dim point2 As New Point(230, TOP_OF_GRAPH)

            collection.Add(point1)
            collection.Add(point2)

            Return collection
        End Get
    End Property

    Public ReadOnly Property GraphSpeedLinePoints() As PointCollection
        Get
            Dim collection As New PointCollection
            Dim point1 As New Point(LEFT_OF_GRAPH, TopSpeedTranslation)
            ' Runs from the y axis to where the accel ramp reaches top speed, at the height of the
            ' profile's flat part.
            Dim point2 As New Point(LEFT_OF_GRAPH + (_accelRampTime * _xScale), TopSpeedTranslation)

            collection.Add(point1)
            collection.Add(point2)

            Return collection
        End Get
    End Property

    Public ReadOnly Property GraphAccelRampLinePoints() As PointCollection
        Get
            Dim collection As New PointCollection
            Dim accelPoint1 As New Point(AccelRampTranslation, TopSpeedTranslation)
            ' Vertical guide from the top-speed corner down to y 180, past the dimension line at
            ' 170.
            Dim accelPoint2 As New Point(AccelRampTranslation, 180)

            collection.Add(accelPoint1)
            collection.Add(accelPoint2)

            Return collection
        End Get
    End Property

    Public ReadOnly Property GraphDecelRampLinePoints() As PointCollection
        Get
            Dim collection As New PointCollection
            Dim decelPoint1 As New Point(DecelRampTranslation, TopSpeedTranslation)
            Dim decelPoint2 As New Point(DecelRampTranslation, 180)

            collection.Add(decelPoint1)
            collection.Add(decelPoint2)

            Return collection
        End Get
    End Property

    Public ReadOnly Property AccelDimensionLinePoints() As PointCollection
        Get
            Dim collection As New PointCollection
            ' The acceleration dimension runs along y 170, below the x axis at 160, from x 28 to
            ' the end of the accel ramp.
            Dim accel1 As New Point(28, 170)
            Dim accel2 As New Point(AccelRampTranslation, 170)

            collection.Add(accel1)
            collection.Add(accel2)

            Return collection
        End Get
    End Property

    Public ReadOnly Property DecelDimensionLinePoints() As PointCollection
        Get
            Dim collection As New PointCollection
            Dim decel1 As New Point(DecelRampTranslation, 170)
            Dim decel2 As New Point(242, 170)

            collection.Add(decel1)
            collection.Add(decel2)

            Return collection
        End Get
    End Property

    Public ReadOnly Property AccelDimensionXCursorLinePoints() As PointCollection
        Get
            Dim collection As New PointCollection
            Dim cursor1 As New Point(LEFT_OF_GRAPH, 160)
            Dim cursor2 As New Point(LEFT_OF_GRAPH, 170)

            collection.Add(cursor1)
            collection.Add(cursor2)

            Return collection
        End Get
    End Property

    Public ReadOnly Property DecelDimensionXCursorLinePoints() As PointCollection
        Get
            Dim collection As New PointCollection
            Dim cursor1 As New Point(230, 160)
            Dim cursor2 As New Point(230, 170)

            collection.Add(cursor1)
            collection.Add(cursor2)

            Return collection
        End Get
    End Property

    Public ReadOnly Property AccelDimensionLeftArrow() As PointCollection
        Get
            ' The left arrowhead tip sits TEXT_PADDING right of the y axis.
            Return DrawLeftArrow(LEFT_OF_GRAPH + TEXT_PADDING, 170, 4)
        End Get
    End Property

    Public ReadOnly Property AccelDimensionRightArrow() As PointCollection
        Get
            Return DrawRightArrow(AccelRampTranslation + TEXT_PADDING, 170, 4)
        End Get
    End Property

    Public ReadOnly Property DecelDimensionLeftArrow() As PointCollection
        Get
            Return DrawLeftArrow(DecelStartTimeTextTranslation, 170, 4)
        End Get
    End Property

    Public ReadOnly Property DecelDimensionRightArrow() As PointCollection
        Get
            ' 230.3 is the graph's right edge of 230 plus TEXT_PADDING.
            Return DrawRightArrow(230.3, 170, 4)
        End Get
    End Property

    ''' <summary>
    ''' Returns a closed triangle pointing left: the tip at pointX, two back corners size units
    ''' right and size units above and below, then the tip again. With size 4 the head is 8 units
    ''' tall and 4 deep.
    ''' </summary>
    Private Function DrawLeftArrow(pointX As Double, centerY As Double, size As Double) As PointCollection
        Dim collection As New PointCollection
        Dim arrowPoint As New Point(pointX, centerY)
        Dim arrowPoint2 As New Point(pointX + size, centerY - size)
        Dim arrowPoint3 As New Point(pointX + size, centerY + size)
        Dim arrowPoint4 As New Point(pointX, centerY)

        collection.Add(arrowPoint)
        collection.Add(arrowPoint2)
        collection.Add(arrowPoint3)
        collection.Add(arrowPoint4)
        Return collection
    End Function

    ''' <summary>
    ''' Mirror of DrawLeftArrow, with the back corners size units to the left of the tip.
    ''' </summary>
    Private Function DrawRightArrow(pointX As Double, centerY As Double, size As Double) As PointCollection
        Dim collection As New PointCollection
        Dim arrowPoint As New Point(pointX, centerY)
        Dim arrowPoint2 As New Point(pointX - size, centerY - size)
        Dim arrowPoint3 As New Point(pointX - size, centerY + size)
        Dim arrowPoint4 As New Point(pointX, centerY)

        collection.Add(arrowPoint)
        collection.Add(arrowPoint2)
        collection.Add(arrowPoint3)
        collection.Add(arrowPoint4)
        Return collection
    End Function

    Public ReadOnly Property TopSpeedTranslation() As Double
        Get
            ' Example: max speed 100 gives a y scale of 1.5, so a top speed of 60 scales to 90 and
            ' maps to 10 + 150 - 90 = 70.
            Return TopOfGraphTransform(_topSpeed * _yScale)
        End Get
    End Property

    Public ReadOnly Property AccelRampTranslation() As Double
        Get
            Return LEFT_OF_GRAPH + (_accelRampTime * _xScale)
        End Get
    End Property

    Public ReadOnly Property DecelRampTranslation() As Double
        Get
            Return LEFT_OF_GRAPH + ((_totalTime - _decelRampTime) * _xScale)
        End Get
    End Property

    Public ReadOnly Property AccelRampTextTranslation() As Double
        Get

            Dim modifier As Integer
            ' The ramp time is compared with TOP_OF_GRAPH, that is 10. Values of 10 or more format
            ' with an extra integer digit in DisplayAccelRampTime, and the label is shifted 30
            ' units left instead of 20.
            If _accelRampTime >= TOP_OF_GRAPH Then
                modifier = 30
            Else
                modifier = 20
            End If

            Return LEFT_OF_GRAPH + (_accelRampTime * _xScale) - TEXT_PADDING - modifier
        End Get
    End Property

    Public ReadOnly Property DecelRampTextTranslation() As Double
        Get
            ' The label sits DIMENSIONAL_Y_TEXT_OFFSET plus TEXT_PADDING to the right of the end
            ' of the run.
            Return LEFT_OF_GRAPH + (_totalTime * _xScale) + DIMENSIONAL_Y_TEXT_OFFSET + TEXT_PADDING
        End Get
    End Property

    Public ReadOnly Property TotalTimeTextTranslation() As Double
        Get
            Return LEFT_OF_GRAPH + (_totalTime * _xScale) + 0.6
        End Get
    End Property

    Public ReadOnly Property DecelStartTimeTextTranslation() As Double
        Get
            Return LEFT_OF_GRAPH + ((_totalTime - _decelRampTime) * _xScale) + TEXT_PADDING
        End Get
    End Property

    Public ReadOnly Property TopSpeedTextTranslation() As Double
        Get
            Return TopSpeedTranslation + TEXT_PADDING
        End Get
    End Property

    Public ReadOnly Property DimensionTextTopTranslation() As Double
        Get
            ' Fixed y positions for the two rows of labels below the x axis; DrawGraph still
            ' notifies them with the rest.
            Return 162
        End Get
    End Property

    Public ReadOnly Property AbsoluteTimeTextTopTranslation() As Double
        Get
            Return 175
        End Get
    End Property

    Public ReadOnly Property DisplayTargetSpeed() As String
        Get
            ' The format gives two decimals, group separators and at least one integer digit, so
            ' 1234.5 shows as 1,234.50 with the current culture's separators.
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
            ' When top speed matches max speed, passed to Doubles.AreEqual with 0.001,
            ' TopSpeedTranslation is TOP_OF_GRAPH. The speed line then lies on the target speed
            ' line, and the label is collapsed.
            If Doubles.AreEqual(_topSpeed, _maxSpeed, 0.001) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Public Sub DrawGraph(startPosition As Double, targetPosition As Double, speed As Double, accel As Double, decel As Double, maxMotorSpeed As Double)
        _startPosition = startPosition
        _targetPosition = targetPosition
        _targetSpeed = speed
        _accel = accel
        _decel = decel
        _maxSpeed = maxMotorSpeed

        ' Top speed is computed first because total time and both ramp times take _topSpeed as
        ' input.
        _topSpeed = TrajectoryCalculation.CalculateTopSpeed(_startPosition, _targetPosition, _targetSpeed, _accel, _decel, 0, 0, False)
        _totalTime = TrajectoryCalculation.CalculateTotalRunningTime(_startPosition, _targetPosition, _topSpeed, _accel, _decel)
        _accelRampTime = TrajectoryCalculation.CalculateRampTime(_topSpeed, _accel, 0)
        _decelRampTime = TrajectoryCalculation.CalculateRampTime(0, _decel, _topSpeed)

        ' When Doubles.IsZero reports zero total time or zero max speed, the scale falls back to
        ' 0.001 instead of dividing. Time points then crowd near x 40, or speed points near y 160.
        _xScale = If(Doubles.IsZero(_totalTime), 0.001, MAX_X / _totalTime)
        _yScale = If(Doubles.IsZero(_maxSpeed), 0.001, MAX_Y / _maxSpeed)

        ' Getters hold no cached geometry, so these notifications are what make bindings read it
        ' again. Any new bound property that depends on the fields above must be added to this
        ' list.
        NotifyPropertyChanged("GraphPoints")

        NotifyPropertyChanged("GraphTargetSpeedLinePoints")
        NotifyPropertyChanged("GraphSpeedLinePoints")
        NotifyPropertyChanged("GraphAccelRampLinePoints")
        NotifyPropertyChanged("GraphDecelRampLinePoints")

        NotifyPropertyChanged("AccelDimensionLinePoints")
        NotifyPropertyChanged("DecelDimensionLinePoints")
        NotifyPropertyChanged("AccelDimensionXCursorLinePoints")
        NotifyPropertyChanged("DecelDimensionXCursorLinePoints")
        NotifyPropertyChanged("AccelDimensionLeftArrow")
        NotifyPropertyChanged("DecelDimensionLeftArrow")
        NotifyPropertyChanged("AccelDimensionRightArrow")
        NotifyPropertyChanged("DecelDimensionRightArrow")

        NotifyPropertyChanged("TopSpeedTranslation")
        NotifyPropertyChanged("AccelRampTranslation")
        NotifyPropertyChanged("DecelRampTranslation")

        NotifyPropertyChanged("AccelRampTextTranslation")
        NotifyPropertyChanged("DecelRampTextTranslation")
        NotifyPropertyChanged("TotalTimeTextTranslation")
        NotifyPropertyChanged("TopSpeedTextTranslation")
        NotifyPropertyChanged("DecelStartTimeTextTranslation")
        NotifyPropertyChanged("DimensionTextTopTranslation")
        NotifyPropertyChanged("AbsoluteTimeTextTopTranslation")

        NotifyPropertyChanged("DisplayTopSpeed")
        NotifyPropertyChanged("DisplayMaxSpeed")
        NotifyPropertyChanged("DisplayTargetSpeed")
        NotifyPropertyChanged("DisplayAccelRampTime")
        NotifyPropertyChanged("DisplayDecelRampTime")
        NotifyPropertyChanged("DisplayStartDecelRampTime")
        NotifyPropertyChanged("DisplayTotalTime")
        NotifyPropertyChanged("ShouldDisplaySpeed")
    End Sub

    ''' <summary>
    ''' Turns a scaled value into canvas y: 0 gives 160 and MAX_Y gives TOP_OF_GRAPH, so larger
    ''' values draw higher.
    ''' </summary>
    Private Function TopOfGraphTransform(number As Double) As Double
        Return TOP_OF_GRAPH + (MAX_Y - number)
    End Function

End Class
End Namespace
