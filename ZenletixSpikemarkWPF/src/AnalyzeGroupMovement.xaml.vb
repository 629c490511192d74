' Shows a window for analysing one group movement. The user picks one motor's movement from the
' group, then one of its recorded runs, and sees that run's current and frequency curves drawn by
' hand on two canvases. Each curve sits over a red line holding the highest value seen at every
' position across all recorded runs. The window is its own DataContext, so bound controls read the
' properties here, which raise PropertyChanged when they change. Selecting a motor resets the
' extremes, clears both graphs, rescans the run history and rebuilds the max lines, while
' selecting a run swaps in its data and redraws. Mouse moves snap an orange marker to the nearest
' drawn point and convert it back to data units, and the global cue-link switch is off while the
' window is open and restored when it closes.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.CueCommands


Public Class AnalyzeGroupMovement
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' The movement under analysis; GroupMotor, the title and the list of motor movements all read
    ''' from it.
    ''' </summary>
    Private _groupMove As GroupMovement

    ''' <summary>
    ''' Value of the global AllLinksEnabled flag when the window loaded, written back when it
    ''' closes.
    ''' </summary>
    Private _linkState As Boolean

    Public Property WindowTitle As String
        Set
            Me._windowTitle = Value
            NotifyPropertyChanged()
        End Set
        Get
            Return Me._windowTitle
        End Get
    End Property
    Public Property GroupMove As GroupMovement
        Set(value As GroupMovement)
            Me._groupMove = value
            NotifyPropertyChanged()
        End Set
        Get
            Return Me._groupMove
        End Get
    End Property
    ''' <summary>
    ''' Casts the movement's Stagehand to MotorGroup; CType throws InvalidCastException for any
    ''' other type, so this window only works for movements driven by a motor group.
    ''' </summary>
    Public ReadOnly Property GroupMotor As MotorGroup
        Get
            Return CType(Me._groupMove.Stagehand, MotorGroup)
        End Get
    End Property
    Private _windowTitle As String
    Private _selectedMove As MotorMovement
    ''' <summary>
    ''' Reassigning the same instance does nothing; a different one raises the change and then runs
    ''' NewMotorSelected, which resets and redraws everything for that motor.
    ''' </summary>
    Public Property SelectedMove As MotorMovement

        Set(value As MotorMovement)
            If (Not Object.ReferenceEquals(value, _selectedMove)) Then
                Me._selectedMove = value
                NotifyPropertyChanged()
                NewMotorSelected()
            End If
        End Set
        Get
            Return Me._selectedMove
        End Get

    End Property

    ''' <summary>
    ''' Samples of the run being displayed, swapped in from a DriveHistory entry or emptied by
    ''' ClearGraphs; the gray curve is built from it.
    ''' </summary>
    Private _localAmpsCollection As ObservableCollection(Of Amperage)
    ''' <summary>
    ''' One sample per distinct position, holding the largest value any recorded run reached there;
    ''' MaxLine builds it and the graph draws it in red.
    ''' </summary>
    Private _maxAmpLine As ObservableCollection(Of Amperage)

    Private _localHertzCollection As ObservableCollection(Of Hertz)
    Private _maxHzLine As ObservableCollection(Of Hertz)

    ''' <summary>
    ''' Backing fields of MovementMaxAmps and MovementMinAmps, like the Hertz pair below;
    ''' ListView_ItemClick and ClearGraphs write them directly, which changes what those properties
    ''' return without raising PropertyChanged.
    ''' </summary>
    Private _localAmpMax As Amperage
    Private _localAmpMin As Amperage

    Private _localHertzMax As Hertz
    Private _localHertzMin As Hertz

    Private _localDate As Date


    ''' <summary>
    ''' Screen points handed to the current polylines as their Points; the next redraw clears them
    ''' to blank the old curves, and the mouse handlers search them for the nearest point.
    ''' </summary>
    Private _ampsDataPoints As PointCollection
    Private _maxAmpsDataPoints As PointCollection

    Private _hertzsDataPoints As PointCollection
    Private _maxhzDataPoints As PointCollection

    'Tracking mouse loc.
    Private _mousePoint As Shapes.Ellipse
    Private _mouseHzPoint As Shapes.Ellipse

    'Axis and curve elements added by the last redraw of each graph.
    Private _ampsGraphElements As New List(Of UIElement)
    Private _hzGraphElements As New List(Of UIElement)

    Private _mouseAmpsValue As Double
    Private _mouseAmpsPosition As Double
    Private _mouseHertzValue As Double
    Private _mouseHertzPosition As Double


    Public Property MovementMinAmps As Amperage
        Set(value As Amperage)
            Me._localAmpMin = value
            NotifyPropertyChanged()
        End Set
        Get
            Return Me._localAmpMin
        End Get
    End Property
    Public Property MovementMaxAmps As Amperage
        Set(value As Amperage)
            Me._localAmpMax = value
            NotifyPropertyChanged()
        End Set
        Get
            Return Me._localAmpMax
        End Get
    End Property
    Public Property MovementMinHertz As Hertz
        Set(value As Hertz)
            Me._localHertzMin = value
            NotifyPropertyChanged()
        End Set
        Get
            Return Me._localHertzMin
        End Get
    End Property
    Public Property MovementMaxHertz As Hertz
        Set(value As Hertz)
            Me._localHertzMax = value
            NotifyPropertyChanged()
        End Set
        Get
            Return Me._localHertzMax
        End Get
    End Property
    ''' <summary>
    ''' Setting the date also announces NumAmpsPoints and NumHertzPoints, which have no setter of
    ''' their own, so callers assign LocalDate after swapping the sample collections to get the
    ''' shown counts refreshed.
    ''' </summary>
    Public Property LocalDate As Date
        Set(value As Date)
            Me._localDate = value
            NotifyPropertyChanged()
            NotifyPropertyChanged("NumAmpsPoints")
            NotifyPropertyChanged("NumHertzPoints")
        End Set
        Get
            Return Me._localDate
        End Get
    End Property
    ''' <summary>
    ''' Count of the displayed run's samples, boxed as Object; a change only reaches the UI through
    ''' the LocalDate setter.
    ''' </summary>
    Public ReadOnly Property NumAmpsPoints As Object
        Get
            Return Me._localAmpsCollection.Count
        End Get
    End Property
    Public ReadOnly Property NumHertzPoints As Object
        Get
            Return Me._localHertzCollection.Count
        End Get
    End Property
    Public Property MouseAmpsValue As Double
        Get
            Return Me._mouseAmpsValue
        End Get
        Set(value As Double)
            ' Changes smaller than 0.01 are ignored so cursor jitter does not flood the bindings:
            ' going from 3.000 to 3.004 keeps 3.000 and raises nothing, while 3.02 is stored and
            ' announced.
            If (Math.Abs(value - Me._mouseAmpsValue) < 0.01) = False Then
                Me._mouseAmpsValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property
    Public Property MouseAmpsPosition As Double
        Get
            Return Me._mouseAmpsPosition
        End Get
        Set(value As Double)
            If (Math.Abs(value - MouseAmpsPosition) < 0.01) = False Then
                Me._mouseAmpsPosition = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property
    Public Property MouseHertzValue As Double
        Get
            Return Me._mouseHertzValue
        End Get
        Set(value As Double)
            If (Math.Abs(value - Me._mouseHertzValue) < 0.01) = False Then
                Me._mouseHertzValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property
    Public Property MouseHertzPosition As Double
        Get
            Return Me._mouseHertzPosition
        End Get
        Set(value As Double)
            If (Math.Abs(value - MouseHertzPosition) < 0.01) = False Then
                Me._mouseHertzPosition = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ' Private Member varibles


    Const AXIS_STROKE_WIDTH As Double = 0.25
    Const MAX_STROKE_WIDTH As Double = 0.25
    Const CURRENT_STROKE_WIDTH As Double = 1
    Const MAX_STROKE_OPACITY As Double = 1
    ''' <summary>
    ''' MARGIN is both the inset of the plot area from each canvas edge and the spacing between axis
    ''' ticks; MSTEP is the tick length and also divides the canvas width to give the mouse search
    ''' window.
    ''' </summary>
    Const MARGIN As Double = 10
    Const MSTEP As Double = 10
    'Data information
    Private _dataXMax As Double = 0
    ''' <summary>
    ''' Extents of the amps max line in data units. They start at 0 and MakeAmpsGraph only ever
    ''' widens them, so the scale always includes zero and never shrinks while the window is open,
    ''' even after switching motor or removing runs; the Y minimum stays 0.
    ''' </summary>
    Private _dataYMax As Double = 0
    Private _dataYMin As Double = 0
    Private _dataXMin As Double = 0
    'Graph Canvas Constants
    Private _graphXMin As Double = MARGIN
    ''' <summary>
    ''' Right and bottom edges of the plot area, recomputed from the canvas size on each redraw; the
    ''' left and top edges stay at MARGIN.
    ''' </summary>
    Private _graphXMax As Double
    Private _graphYmin As Double = MARGIN
    Private _graphYMax As Double
    'Ratios to convert
    Private _xDataToGraphRatio As Double
    ''' <summary>
    ''' Pixels per data unit; the Y factor is made negative because canvas Y grows downward.
    ''' </summary>
    Private _yDataToGraphRatio As Double

    ' Private Member varibles
    'Data information
    Private _dataHzXMax As Double = 0
    ''' <summary>
    ''' The same extents for the Hertz graph, kept apart and likewise only ever widened, by
    ''' MakeHertzGraph.
    ''' </summary>
    Private _dataHzYMax As Double = 0
    Private _dataHzYMin As Double = 0
    Private _dataHzXMin As Double = 0
    'Graph Canvas Constants
    Private _graphHzXMin As Double = MARGIN
    Private _graphHzXMax As Double
    Private _graphHzYmin As Double = MARGIN
    Private _graphHzYMax As Double
    'Ratios to convert
    Private _xHzDataToGraphRatio As Double
    Private _yHzDataToGraphRatio As Double

    ''' <summary>
    ''' Needs a movement whose Stagehand is a MotorGroup and which has at least one child, because
    ''' the title reads GroupMotor and the first child becomes the selection.
    ''' </summary>
    Public Sub New(movement As GroupMovement)

        ' This call is required by the designer.
        InitializeComponent()
        ' The soft-stop button gets a command built over the show's whole Stagehands collection.
        btnSoftStop.Command = New SoftStopCommand(SpikemarkCore.Show.Instance.Stagehands)
        ' Bindings in the XAML resolve against this window's own properties.
        Me.DataContext = Me

        Me._groupMove = movement

        ' _groupMove must be set first because GroupMotor reads it; a group named Stage with ID 3
        ' gives "Stage movement 3".
        Me.WindowTitle = $"{GroupMotor.Name} movement {movement.ID}"

        Me._mousePoint = New System.Windows.Shapes.Ellipse()
        Me._mouseHzPoint = New System.Windows.Shapes.Ellipse()
        'Amps
        Me.MovementMaxAmps = New Amperage(0, Date.Now, 0)
        Me.MovementMinAmps = New Amperage(0, Date.Now, 0)
        Me._localAmpsCollection = New ObservableCollection(Of Amperage)
        Me._maxAmpLine = New ObservableCollection(Of Amperage)
        'Hertz
        Me.MovementMaxHertz = New Hertz(0, Date.Now, 0)
        Me.MovementMinHertz = New Hertz(0, Date.Now, 0)
        Me._localHertzCollection = New ObservableCollection(Of Hertz)
        Me._maxHzLine = New ObservableCollection(Of Hertz)

        ' _selectedMove is still Nothing here, so this assignment already triggers
        ' NewMotorSelected, which clears and redraws both graphs; the collections above must exist
        ' before it runs.
        Me.SelectedMove = CType(Me.GroupMove.Children(0), MotorMovement)
        ' First we have to make sure that the global max is set. During the live update, or just reloading, 
        ' the global vars don't get reset
        Me.FindMaxAndMins()
        Me.MaxLine()
    End Sub

    Private Sub HandleSelectedMovePropertyChanged(sender As Object, e As PropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' The extremes are first set from MakeMin and MakeMax, ClearGraphs then zeroes them and
    ''' empties the displayed run, and FindMaxAndMins finally replaces them from the new motor's
    ''' stored values and history. No run is shown until one is picked in the list.
    ''' </summary>
    Private Sub NewMotorSelected()
        Me.MovementMaxAmps = Amperage.MakeMin()
        Me.MovementMinAmps = Amperage.MakeMax()
        Me.MovementMaxHertz = Hertz.MakeMin()
        Me.MovementMinHertz = Hertz.MakeMax()

        Me.ClearGraphs()
        Me.FindMaxAndMins()
        Me.MaxLine()
    End Sub
    ''' <summary>
    ''' Finds the MAx Values for the motor and sycnhronizes the motors min/max vars when analyzing
    ''' </summary>
    Private Sub FindMaxAndMins()
        ' The scan starts from the extremes stored on the movement, so it can only widen them: a
        ' stored maximum of 3.0 with runs peaking at 2.5 and 4.1 gives 4.1.
        Me.MovementMaxAmps = Me.SelectedMove.MaxAmps
        Me.MovementMinAmps = Me.SelectedMove.MinAmps

        Me.MovementMaxHertz = Me.SelectedMove.MaxHertz
        Me.MovementMinHertz = Me.SelectedMove.MinHertz

        ' With no history the stored extremes are shown unchanged and nothing is written back.
        If Me.SelectedMove.DriveHistory.Count > 0 Then

            ' Look though them

            For i = 0 To Me.SelectedMove.DriveHistory.Count - 1

                If (Me.MovementMaxAmps.Value < Me.SelectedMove.DriveHistory(i).MaxAmps.Value) Then
                    Me.MovementMaxAmps = Me.SelectedMove.DriveHistory(i).MaxAmps
                End If
                ' Negative run minima are skipped: against a stored 1.0, runs with minima -1 and
                ' 0.8 give 0.8.
                If (Me.MovementMinAmps.Value > Me.SelectedMove.DriveHistory(i).MinAmps.Value And Me.SelectedMove.DriveHistory(i).MinAmps.Value >= 0) Then
                    Me.MovementMinAmps = Me.SelectedMove.DriveHistory(i).MinAmps
                End If
                If (Me.MovementMaxHertz.Value < Me.SelectedMove.DriveHistory(i).MaxHertz.Value) Then
                    Me.MovementMaxHertz = Me.SelectedMove.DriveHistory(i).MaxHertz
                End If
                If (Me.MovementMinHertz.Value > Me.SelectedMove.DriveHistory(i).MinHertz.Value And Me.SelectedMove.DriveHistory(i).MinHertz.Value >= 0) Then
                    Me.MovementMinHertz = Me.SelectedMove.DriveHistory(i).MinHertz
                End If
            Next
            ' The widened extremes are written back, so the movement keeps them for the next
            ' analysis.
            Me.SelectedMove.MaxAmps = Me.MovementMaxAmps
            Me.SelectedMove.MinAmps = Me.MovementMinAmps
            Me.SelectedMove.MaxHertz = Me.MovementMaxHertz
            Me.SelectedMove.MinHertz = Me.MovementMinHertz
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Create the OnPropertyChanged method to raise the event 
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Sub Window_OnLoaded(sender As Object, e As RoutedEventArgs)
        ' The current setting is saved before every cue link is disabled for as long as this
        ' window is open.
        Me._linkState = CueLinks.SharedGlobalCueLink.Instance.AllLinksEnabled
        CueLinks.SharedGlobalCueLink.Instance.AllLinksEnabled = False
    End Sub

    Private Sub Window_OnClosing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        CueLinks.SharedGlobalCueLink.Instance.AllLinksEnabled = Me._linkState
        ' Besides restoring the links, closing takes the group out of its drive polling state.
        GroupMotor.ExitDrivePollingState()
    End Sub

    Private Sub btnRunMovement_Click(sender As Object, e As RoutedEventArgs)
        ' Load runs first, then the UI thread is blocked for 150 ms before the stats are logged
        ' and the movement is started.
        Me.GroupMove.Load()
        System.Threading.Thread.Sleep(150)
        Me.GroupMove.LogStats()
        Me.GroupMove.Run()
    End Sub

    Private Sub ListView_ItemClick(sender As Object, e As SelectionChangedEventArgs)

        ' sender is typed Object, so SelectedIndex is resolved by late binding at run time.
        Dim selected = sender.SelectedIndex
        ' So when you click on a previous amperage, for the same motor,
        'it draws    

        If (selected >= 0) Then
            ' The index must also exist in the current motor's DriveHistory; an out-of-range
            ' selection draws nothing.
            If (selected <= Me.SelectedMove.DriveHistory.Count - 1) Then
                Me._localAmpsCollection = Me.SelectedMove.DriveHistory(selected).AmpDataPoints
                ' Writing the backing fields makes the Movement extremes hold this run's figures,
                ' but no change notification is raised for them.
                Me._localAmpMax = Me.SelectedMove.DriveHistory(selected).MaxAmps
                Me._localAmpMin = Me.SelectedMove.DriveHistory(selected).MinAmps

                Me._localHertzCollection = Me.SelectedMove.DriveHistory(selected).HertzDataPoints
                Me._localHertzMax = Me.SelectedMove.DriveHistory(selected).MaxHertz
                Me._localHertzMin = Me.SelectedMove.DriveHistory(selected).MinHertz

                ' MaxLine runs before drawing so the scale covers every run; the selected run's
                ' points are part of that input, so they lie within it.
                Me.MaxLine()
                Me.MakeAmpsGraph()
                Me.MakeHertzGraph()
                ' Set last so the point counts it announces reflect the collections just swapped
                ' in.
                Me.LocalDate = Me.SelectedMove.DriveHistory(selected).DateRun

            End If
        End If
    End Sub

    ''' <summary>
    ''' Empties the displayed run and zeroes the extremes, then redraws, leaving only the axes, the
    ''' red max lines and the marker.
    ''' </summary>
    Private Sub ClearGraphs()
        Me._localAmpsCollection = New ObservableCollection(Of Amperage)
        Me._localAmpMax = New Amperage(0, Date.Now, 0)
        Me._localAmpMin = New Amperage(0, Date.Now, 0)

        Me._localHertzCollection = New ObservableCollection(Of Hertz)
        Me._localHertzMax = New Hertz(0, Date.Now, 0)
        Me._localHertzMin = New Hertz(0, Date.Now, 0)
        ' New Date is DateTime.MinValue; setting it also refreshes the point counts, now 0.
        Me.LocalDate = New Date
        Me.MaxLine()
        Me.MakeAmpsGraph()
        Me.MakeHertzGraph()
    End Sub

    ''' <summary>
    ''' Pools the samples of every recorded run of the selected motor, orders them by position and
    ''' keeps the highest value at each distinct position. Run A with (10, 2.0) and (20, 3.0) and
    ''' run B with (10, 2.5) and (30, 1.0) give the line (10, 2.5), (20, 3.0), (30, 1.0).
    ''' </summary>
    Private Sub MaxLine()

        Me._maxAmpLine = New ObservableCollection(Of Amperage)
        Me._maxHzLine = New ObservableCollection(Of Hertz)

        Dim allAmps = New ObservableCollection(Of Amperage)
        Dim allHz = New ObservableCollection(Of Hertz)

        ' ToList snapshots the history, and each pass builds a new collection holding everything
        ' gathered so far plus this run's points.
        For Each runHistory In Me.SelectedMove.DriveHistory.ToList()
            allAmps = New ObservableCollection(Of Amperage)(allAmps.Concat(runHistory.AmpDataPoints))
            allHz = New ObservableCollection(Of Hertz)(allHz.Concat(runHistory.HertzDataPoints))
        Next
        'Then order by position
        Dim orderedCaps = New ObservableCollection(Of Amperage)(allAmps.OrderBy(Function(x) x.Position))

        'ok sort by position then find max at each pos

        For Each conentCap In From n In orderedCaps Group By n.Position Into Count(), Itemss = Group
            ' Groups form on exactly equal positions and, because the input is sorted, come out in
            ' ascending position order. The Integer.MinValue start is replaced by the first sample
            ' with a greater value, so each group normally yields one of its own samples.
            Dim runMax = New Amperage(Integer.MinValue, Date.Now, 0)
            For Each rr In conentCap.Itemss
                If (rr.Value > runMax.Value) Then
                    runMax = rr
                End If
            Next
            Me._maxAmpLine.Add(runMax)
        Next

        ' Frequency samples are pooled and grouped the same way, independently, so the two lines
        ' can have different positions.
        Dim orderedHz = New ObservableCollection(Of Hertz)(allHz.OrderBy(Function(x) x.Position))
        For Each conentHz In From n In orderedHz Group By n.Position Into Count(), Itemss = Group
            Dim runMax = New Hertz(Integer.MinValue, Date.Now, 0)
            For Each rr In conentHz.Itemss
                If (rr.Value > runMax.Value) Then
                    runMax = rr
                End If
            Next
            Me._maxHzLine.Add(runMax)
        Next


    End Sub

    ''' <summary>
    ''' Rebuilds the whole current graph: removes the marker and what the last call drew, draws
    ''' fresh axes, scales the max line and the displayed run into pixels, adds both polylines and
    ''' puts the marker back.
    ''' </summary>
    Private Sub MakeAmpsGraph()
        ' Make Grid
        If Not Me.CanvasGraph.Children.Contains(Me._mousePoint) Then

        Else
            ' The marker is removed here and re-added at the end so it stays the last child and is
            ' drawn above the curves.
            Me.CanvasGraph.Children.Remove(Me._mousePoint)
        End If

        ' The previous polylines still hold these collections as their Points, so clearing them
        ' blanks the old curves; the old polyline and axis elements are then removed.
        If Me._ampsDataPoints IsNot Nothing Then Me._ampsDataPoints.Clear()
        If Me._maxAmpsDataPoints IsNot Nothing Then Me._maxAmpsDataPoints.Clear()
        For Each oldElement In Me._ampsGraphElements
            Me.CanvasGraph.Children.Remove(oldElement)
        Next
        Me._ampsGraphElements.Clear()

        ' Create Grid

        Me._graphXMax = Me.CanvasGraph.Width - MARGIN
        ' The plot area runs from MARGIN to size minus MARGIN on each axis: a 400 by 200 canvas
        ' gives x from 10 to 390 and y from 10 to 190.
        Me._graphYMax = Me.CanvasGraph.Height - MARGIN

        ' X Axis Units
        Dim AxisUnits = New GeometryGroup()
        AxisUnits.Children.Add(New LineGeometry(New Point(0, Me._graphYMax), New Point(CanvasGraph.Width, Me._graphYMax)))

        ' Ticks every MARGIN pixels from 20 up to width minus 10, each MSTEP long and centred on
        ' the x axis line.
        For i = Me._graphXMin + MARGIN To CanvasGraph.Width - MARGIN Step MARGIN
            AxisUnits.Children.Add(New LineGeometry(New Point(i, Me._graphYMax - MSTEP / 2), New Point(i, Me._graphYMax + MSTEP / 2)))
        Next

        Dim xAxis = New Path()
        xAxis.StrokeThickness = AXIS_STROKE_WIDTH
        xAxis.Stroke = Brushes.DarkGray
        xAxis.Data = AxisUnits
        Me.CanvasGraph.Children.Add(xAxis)

        Dim yAxisUnits = New GeometryGroup()
        yAxisUnits.Children.Add(New LineGeometry(New Point(_graphXMin, 0), New Point(_graphXMin, CanvasGraph.Height)))

        ' Y ticks every 10 pixels from 10 to height minus 10, centred on the y axis at x = 10.
        For i = MARGIN To CanvasGraph.Height - MARGIN Step MARGIN
            yAxisUnits.Children.Add(New LineGeometry(New Point(_graphXMin - MSTEP / 2, i), New Point(_graphXMin + MSTEP / 2, i)))
        Next

        Dim yAxis = New Path()
        yAxis.StrokeThickness = AXIS_STROKE_WIDTH
        yAxis.Stroke = Brushes.DarkGray
        yAxis.Data = yAxisUnits
        Me.CanvasGraph.Children.Add(yAxis)

        'Data Display

        Dim ampsDisplayColor As Brush = Brushes.DimGray
        Dim maxDisplayColor As Brush = Brushes.Red
        ' Brushes.Red is a shared frozen brush whose Opacity cannot be set, so a clone is taken
        ' first.
        If (maxDisplayColor.IsFrozen) Then

            maxDisplayColor = maxDisplayColor.Clone()

        End If

        maxDisplayColor.Opacity = MAX_STROKE_OPACITY

        Me._ampsDataPoints = New PointCollection
        Me._maxAmpsDataPoints = New PointCollection
        ' Only the max line sets the extents, and only by widening them from their current values.
        For Each a0 In Me._maxAmpLine


            If (a0.Value > Me._dataYMax) Then Me._dataYMax = a0.Value
            If (a0.Position > Me._dataXMax) Then Me._dataXMax = a0.Position
            If (a0.Position < Me._dataXMin) Then Me._dataXMin = a0.Position
        Next

        ' With a 380-pixel-wide plot and positions 0 to 1900 the X factor is 0.2; with a
        ' 180-pixel-high plot and a top value of 9 the Y factor is -20, so 4.5 maps to 4.5 × -20 +
        ' 190 = 100 and 0 to the bottom edge at 190.
        Me._xDataToGraphRatio = (Me._graphXMax - Me._graphXMin) / (Me._dataXMax - Me._dataXMin)
        Me._yDataToGraphRatio = (Me._graphYMax - Me._graphYmin) / (Me._dataYMax - Me._dataYMin) * -1
        ' The displayed run uses the max line's scale, so its curve lines up with the red line.
        For n = 0 To Me._localAmpsCollection.Count - 1
            Dim xCord As Double = Me._localAmpsCollection(n).Position
            Dim yCord As Double = Me._localAmpsCollection(n).Value

            Dim xGraph As Double = Me.ConvertToGraphXCord(xCord)
            Dim yGraph As Double = Me.ConvertToGraphYCord(yCord)

            Me._ampsDataPoints.Add(New Point(xGraph, yGraph))
        Next
        For m = 0 To Me._maxAmpLine.Count - 1
            Dim xCord As Double = Me._maxAmpLine(m).Position
            Dim yCord As Double = Me._maxAmpLine(m).Value

            Dim xGraph As Double = Me.ConvertToGraphXCord(xCord)
            Dim yGraph As Double = Me.ConvertToGraphYCord(yCord)

            Me._maxAmpsDataPoints.Add(New Point(xGraph, yGraph))

        Next

        Dim ampsDataLine = New Polyline()
        ampsDataLine.StrokeThickness = CURRENT_STROKE_WIDTH
        ampsDataLine.Stroke = ampsDisplayColor
        ampsDataLine.Points = Me._ampsDataPoints

        Dim maxDataLine = New Polyline()
        maxDataLine.StrokeThickness = MAX_STROKE_WIDTH
        maxDataLine.Stroke = maxDisplayColor
        maxDataLine.Points = Me._maxAmpsDataPoints

        ' The red line is added first so the gray current run is drawn over it.
        CanvasGraph.Children.Add(maxDataLine)
        CanvasGraph.Children.Add(ampsDataLine)
        ' Recorded so the next call removes exactly these elements.
        Me._ampsGraphElements.AddRange(New UIElement() {xAxis, yAxis, maxDataLine, ampsDataLine})

        ' Have mouse track

        ampsDisplayColor = Brushes.DarkOrange
        Me._mousePoint.Fill = ampsDisplayColor
        Me._mousePoint.Width = 5
        Me._mousePoint.Height = 5
        Me.CanvasGraph.Children.Add(Me._mousePoint)


    End Sub

    ''' <summary>
    ''' Same steps as MakeAmpsGraph on FrequencyGraph, using the separate Hertz extents and passing
    ''' True to the converters so they pick the Hertz scale.
    ''' </summary>
    Private Sub MakeHertzGraph()
        ' Make Grid
        If Not Me.FrequencyGraph.Children.Contains(Me._mouseHzPoint) Then

        Else
            Me.FrequencyGraph.Children.Remove(Me._mouseHzPoint)
        End If
        ' As in MakeAmpsGraph, clearing these blanks the curves drawn last time, and their
        ' elements are then removed.
        If Me._hertzsDataPoints IsNot Nothing Then Me._hertzsDataPoints.Clear()
        If Me._maxhzDataPoints IsNot Nothing Then Me._maxhzDataPoints.Clear()
        For Each oldElement In Me._hzGraphElements
            Me.FrequencyGraph.Children.Remove(oldElement)
        Next
        Me._hzGraphElements.Clear()
        ' Create Grid

        Me._graphHzXMax = Me.FrequencyGraph.Width - MARGIN
        Me._graphHzYMax = Me.FrequencyGraph.Height - MARGIN

        ' X Axis Units
        Dim AxisUnits = New GeometryGroup()
        AxisUnits.Children.Add(New LineGeometry(New Point(0, Me._graphHzYMax), New Point(FrequencyGraph.Width, Me._graphHzYMax)))

        For i = Me._graphHzXMin + MARGIN To FrequencyGraph.Width - MARGIN Step MARGIN
            AxisUnits.Children.Add(New LineGeometry(New Point(i, Me._graphHzYMax - MSTEP / 2), New Point(i, Me._graphHzYMax + MSTEP / 2)))
        Next

        Dim xAxis = New Path()
        xAxis.StrokeThickness = AXIS_STROKE_WIDTH
        xAxis.Stroke = Brushes.DarkGray
        xAxis.Data = AxisUnits
        Me.FrequencyGraph.Children.Add(xAxis)

        Dim yAxisUnits = New GeometryGroup()
        yAxisUnits.Children.Add(New LineGeometry(New Point(_graphHzXMin, 0), New Point(_graphHzXMin, FrequencyGraph.Height)))

        For i = MARGIN To FrequencyGraph.Height - MARGIN Step MARGIN
            yAxisUnits.Children.Add(New LineGeometry(New Point(_graphHzXMin - MSTEP / 2, i), New Point(_graphHzXMin + MSTEP / 2, i)))
        Next

        Dim yAxis = New Path()
        yAxis.StrokeThickness = AXIS_STROKE_WIDTH
        yAxis.Stroke = Brushes.DarkGray
        yAxis.Data = yAxisUnits
        Me.FrequencyGraph.Children.Add(yAxis)

        'Data Display

        Dim hzDisplayColor As Brush = Brushes.DimGray
        Dim maxDisplayColor As Brush = Brushes.Red
        If (maxDisplayColor.IsFrozen) Then

            maxDisplayColor = maxDisplayColor.Clone()

        End If

        maxDisplayColor.Opacity = MAX_STROKE_OPACITY

        Me._hertzsDataPoints = New PointCollection
        Me._maxhzDataPoints = New PointCollection
        For Each a1 In Me._maxHzLine

            If (a1.Value > Me._dataHzYMax) Then Me._dataHzYMax = a1.Value
            If (a1.Position > Me._dataHzXMax) Then Me._dataHzXMax = a1.Position
            If (a1.Position < Me._dataHzXMin) Then Me._dataHzXMin = a1.Position
        Next

        ' Positions 0 to 1900 on a 380-pixel plot again give 0.2; the ranges are tracked apart
        ' from the amps graph, so the two graphs may scale differently.
        Me._xHzDataToGraphRatio = (Me._graphHzXMax - Me._graphHzXMin) / (Me._dataHzXMax - Me._dataHzXMin)
        Me._yHzDataToGraphRatio = (Me._graphHzYMax - Me._graphHzYmin) / (Me._dataHzYMax - Me._dataHzYMin) * -1
        For n = 0 To Me._localHertzCollection.Count - 1
            Dim xCord As Double = Me._localHertzCollection(n).Position
            Dim yCord As Double = Me._localHertzCollection(n).Value

            Dim xGraph As Double = Me.ConvertToGraphXCord(xCord, True)
            Dim yGraph As Double = Me.ConvertToGraphYCord(yCord, True)

            Me._hertzsDataPoints.Add(New Point(xGraph, yGraph))
        Next
        For m = 0 To Me._maxHzLine.Count - 1
            Dim xCord As Double = Me._maxHzLine(m).Position
            Dim yCord As Double = Me._maxHzLine(m).Value

            Dim xGraph As Double = Me.ConvertToGraphXCord(xCord, True)
            Dim yGraph As Double = Me.ConvertToGraphYCord(yCord, True)

            Me._maxhzDataPoints.Add(New Point(xGraph, yGraph))

        Next


        Dim hzDataLine = New Polyline()
        hzDataLine.StrokeThickness = CURRENT_STROKE_WIDTH
        hzDataLine.Stroke = hzDisplayColor
        hzDataLine.Points = Me._hertzsDataPoints

        Dim maxDataLine = New Polyline()
        maxDataLine.StrokeThickness = MAX_STROKE_WIDTH
        maxDataLine.Stroke = maxDisplayColor
        maxDataLine.Points = Me._maxhzDataPoints

        FrequencyGraph.Children.Add(maxDataLine)
        FrequencyGraph.Children.Add(hzDataLine)
        Me._hzGraphElements.AddRange(New UIElement() {xAxis, yAxis, maxDataLine, hzDataLine})

        ' Have mouse track

        hzDisplayColor = Brushes.DarkOrange
        Me._mouseHzPoint.Fill = hzDisplayColor
        Me._mouseHzPoint.Width = 5
        Me._mouseHzPoint.Height = 5
        Me.FrequencyGraph.Children.Add(Me._mouseHzPoint)


    End Sub

    ''' <summary>
    ''' Snaps the orange marker to the drawn point of the current run nearest the cursor and shows
    ''' that point's value and position in data units.
    ''' </summary>
    Private Sub CanvasGraph_OnMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        'track

        Dim mouseCord As Point = e.GetPosition(Me.CanvasGraph)


        Dim nearPointsAmps = New PointCollection

        If Me._ampsDataPoints IsNot Nothing Then
            For Each i0 In Me._ampsDataPoints

                ' A point qualifies when its x lies within width / MSTEP of the cursor x plus
                ' MARGIN: on a 400-wide canvas with the cursor at 100, that means 70 < x < 150.
                If (Math.Abs(i0.X - mouseCord.X - MARGIN) < CanvasGraph.Width / MSTEP) Then ' check only points within proximity
                    nearPointsAmps.Add(i0)
                End If

                ' The nearest-point search runs inside the outer loop over the points gathered so
                ' far, so the marker may move several times per event and ends on the nearest of
                ' all qualifying points.
                Dim closestGraphPoint As Point = New Point(Double.PositiveInfinity, Double.PositiveInfinity)
                For Each i1 In nearPointsAmps ' find closest point from list of same position points

                    closestGraphPoint = Me.IsPointCloser(closestGraphPoint, i1, mouseCord)

                Next
                ' A still-infinite X means no point has qualified yet, and the marker stays where
                ' it was.
                If (Double.IsPositiveInfinity(closestGraphPoint.X) = False) Then 'Finally if there is a point close set location of mouse point

                    ' Offsetting by half the 5-pixel size centres the marker on the point.
                    Canvas.SetLeft(Me._mousePoint, closestGraphPoint.X - Me._mousePoint.Width /
                                    2)
                    Canvas.SetTop(Me._mousePoint, closestGraphPoint.Y - Me._mousePoint.Height /
                                    2)
                    ' The snapped pixel position is mapped back to data units, so y = 100 on the
                    ' example scale gives 4.5; the setters drop changes under 0.01.
                    Me.MouseAmpsValue = Me.ConvertToActualYValue(closestGraphPoint.Y)
                    Me.MouseAmpsPosition = Me.ConvertToActualXValue(closestGraphPoint.X)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same snapping for the frequency graph, converting back with the Hertz scale.
    ''' </summary>
    Private Sub FrequencyGraph_OnMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        'track
        Dim mouseCord As Point = e.GetPosition(Me.FrequencyGraph)

        Dim nearPointsfHz = New PointCollection

        If Me._hertzsDataPoints IsNot Nothing Then
            For Each i0 In Me._hertzsDataPoints

                If (Math.Abs(i0.X - mouseCord.X - MARGIN) < FrequencyGraph.Width / MSTEP) Then ' check only points within proximity
                    nearPointsfHz.Add(i0)
                End If

                Dim closestGraphPoint As Point = New Point(Double.PositiveInfinity, Double.PositiveInfinity)
                For Each i1 In nearPointsfHz ' find closest point from list of same position points

                    closestGraphPoint = Me.IsPointCloser(closestGraphPoint, i1, mouseCord)

                Next
                If (Double.IsPositiveInfinity(closestGraphPoint.X) = False) Then 'Finally if there is a point close set location of mouse point

                    Canvas.SetLeft(Me._mouseHzPoint, closestGraphPoint.X - Me._mouseHzPoint.Width /
                                    2)
                    Canvas.SetTop(Me._mouseHzPoint, closestGraphPoint.Y - Me._mouseHzPoint.Height /
                                    2)
                    Me.MouseHertzValue = Me.ConvertToActualYValue(closestGraphPoint.Y, True)
                    Me.MouseHertzPosition = Me.ConvertToActualXValue(closestGraphPoint.X, True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns whichever of the two points is nearer the cursor by straight-line distance, keeping
    ''' the current best on a tie. A best at positive infinity has infinite distance, so the first
    ''' finite candidate always replaces it.
    ''' </summary>
    Private Function IsPointCloser(closestPoint As Point, closePoint As Point, currentCordinates As Point) As Point
        Dim dX1 = currentCordinates.X - closestPoint.X 'Compare one set
        Dim dY1 = currentCordinates.Y - closestPoint.Y
        Dim dX2 = currentCordinates.X - closePoint.X 'Compare to other point
        Dim dY2 = currentCordinates.Y - closePoint.Y

        Dim closestDist = Math.Pow((dX1 ^ 2 + dY1 ^ 2), 0.5)
        Dim closeDist = Math.Pow((dX2 ^ 2 + dY2 ^ 2), 0.5)
        If closeDist < closestDist Then

            Return closePoint
        Else
            Return closestPoint
        End If
    End Function


    ''' <summary>
    ''' Deletes the selected run of the current motor, redraws without it and recomputes that
    ''' motor's extremes from the remaining runs.
    ''' </summary>
    Private Sub removeHistory_Click(sender As Object, e As RoutedEventArgs)
        Dim selected As Integer = Me.lstAmpsHistorys.SelectedIndex
        If (selected >= 0) Then
            If selected <= Me.SelectedMove.DriveHistory.Count - 1 Then

                Me._selectedMove.DriveHistory.RemoveAt(selected)
                ' ClearGraphs also rebuilds the max lines, now without the removed run; the graph
                ' scale does not shrink because its extents are only ever widened.
                Me.ClearGraphs()

                ' With no runs left the extremes become zero; otherwise the MakeMin and MakeMax
                ' values are stored first, because FindMaxAndMins starts from the movement's
                ' stored extremes and would keep the removed run's figures.
                If Me.SelectedMove.DriveHistory.Count = 0 Then
                    Me.MovementMaxAmps = New Amperage(0, Date.Now, 0)
                    Me.MovementMinAmps = New Amperage(0, Date.Now, 0)
                    Me.MovementMaxHertz = New Hertz(0, Date.Now, 0)
                    Me.MovementMinHertz = New Hertz(0, Date.Now, 0)
                Else
                    Me.MovementMaxAmps = Amperage.MakeMin()
                    Me.MovementMinAmps = Amperage.MakeMax()
                    Me.MovementMaxHertz = Hertz.MakeMin()
                    Me.MovementMinHertz = Hertz.MakeMax()
                End If
                Me.SelectedMove.MaxAmps = Me.MovementMaxAmps
                Me.SelectedMove.MinAmps = Me.MovementMinAmps
                Me.SelectedMove.MaxHertz = Me.MovementMaxHertz
                Me.SelectedMove.MinHertz = Me.MovementMinHertz

                ' Flags the show's log as changed because the run history was altered.
                SpikemarkCore.Show.Instance.IsDirtyLog = True
                Me.FindMaxAndMins()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Maps a data position to canvas x as (position - data min) × ratio + left edge: 950 becomes
    ''' 950 × 0.2 + 10 = 200 on the example scale; hz selects the Hertz fields.
    ''' </summary>
    Private Function ConvertToGraphXCord(actualX As Double, Optional hz As Boolean = False) As Double

        If hz Then
            Return ((actualX - Me._dataHzXMin) * Me._xHzDataToGraphRatio + Me._graphHzXMin)
        Else
            Return ((actualX - Me._dataXMin) * Me._xDataToGraphRatio + Me._graphXMin)
        End If


    End Function
    ''' <summary>
    ''' Measured from the bottom edge with a negative ratio, so larger values sit higher; the result
    ''' is returned as Object and converted to Double by the callers.
    ''' </summary>
    Private Function ConvertToGraphYCord(actualY As Double, Optional hz As Boolean = False) As Object
        If hz Then
            Return ((actualY - Me._dataHzYMin) * Me._yHzDataToGraphRatio + Me._graphHzYMax)
        Else
            Return ((actualY - Me._dataYMin) * Me._yDataToGraphRatio + Me._graphYMax)
        End If
    End Function
    ''' <summary>
    ''' Inverse of ConvertToGraphXCord: 200 gives (200 - 10) / 0.2 + 0 = 950.
    ''' </summary>
    Private Function ConvertToActualXValue(graphX As Double, Optional hz As Boolean = False) As Double
        If hz Then
            Return ((graphX - Me._graphHzXMin) / Me._xHzDataToGraphRatio + Me._dataHzXMin)
        Else
            Return ((graphX - Me._graphXMin) / Me._xDataToGraphRatio + Me._dataXMin)
        End If

    End Function
    ''' <summary>
    ''' Inverse of ConvertToGraphYCord: 100 gives (100 - 190) / -20 + 0 = 4.5.
    ''' </summary>
    Private Function ConvertToActualYValue(graphY As Double, Optional hz As Boolean = False) As Object
        If hz Then
            Return ((graphY - Me._graphHzYMax) / Me._yHzDataToGraphRatio + Me._dataHzYMin)
        Else
            Return ((graphY - Me._graphYMax) / Me._yDataToGraphRatio + Me._dataYMin)
        End If

    End Function

    ''' <summary>
    ''' Moves the PropertyChanged subscription from the old movement to the new one; setting
    ''' SelectedMove triggers the reset and redraw in NewMotorSelected.
    ''' </summary>
    Private Sub MotorSelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim selected = sender.SelectedIndex

        If (selected >= 0) Then
            If (selected <= Me.GroupMove.Children.Count - 1) Then

                ' The movement chosen in the constructor was never subscribed by this window
                ' before this first removal.
                RemoveHandler Me.SelectedMove.PropertyChanged, AddressOf Me.HandleSelectedMovePropertyChanged
                Me.SelectedMove = CType(Me.GroupMove.Children(selected), MotorMovement)
                AddHandler Me.SelectedMove.PropertyChanged, AddressOf Me.HandleSelectedMovePropertyChanged
            End If
        End If

    End Sub

End Class
