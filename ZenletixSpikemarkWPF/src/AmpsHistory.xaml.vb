' Shows the logged runs of one motor movement and plots the selected run's current and frequency
' readings against position on two canvases, each with a red line of the highest reading at every
' position across all runs. The constructor stores the movement, then FindMaxAndMins computes the
' movement-wide extremes and MaxLine builds both envelopes. Choosing a run copies its readings
' into the local collections and redraws both graphs. makeAmpsGraph and makeHertzGraph set the
' data-to-canvas ratios that the mouse handlers reuse through the Convert functions to turn the
' nearest plotted point back into a reading. While the window is open, all cue links are switched
' off, and their earlier state is restored on closing.
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports Zenletix.SpikemarkCore
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Collections.ObjectModel

''' <summary>
''' Acts as its own binding source (DataContext is set to Me), so any property that raises
''' PropertyChanged can be bound from the XAML.
''' </summary>
Public Class AmpsHistory
    Implements INotifyPropertyChanged

    Const AXIS_STROKE_WIDTH As Double = 0.25
    ''' <summary>
    ''' Red envelope line width; the selected run's line uses CURRENT_STROKE_WIDTH, which is four
    ''' times thicker, so the run stands out over the envelope.
    ''' </summary>
    Const MAX_STROKE_WIDTH As Double = 0.25
    Const CURRENT_STROKE_WIDTH As Double = 1.0
    Const MAX_STROKE_OPACITY As Double = 1.0

    Dim _localAmpsCollection As ObservableCollection(Of Amperage)
    ''' <summary>
    ''' Per-position maxima over every run's amperage readings, rebuilt by MaxLine and used both as
    ''' the red line and to set the amps graph's data range.
    ''' </summary>
    Dim _maxAmpLine As ObservableCollection(Of Amperage)
    Dim _localHertzCollection As ObservableCollection(Of Hertz)
    Dim _maxHzLine As ObservableCollection(Of Hertz)
    Dim _localAmpMax, _localAmpMin As Amperage
    Dim _localHertzMax, _localHertzMin As Hertz
    Dim WithEvents _localMovement As MotorMovement
    Dim _localDate As DateTime

    ''' <summary>
    ''' These collections are reused by the polylines they are assigned to, so clearing one at the
    ''' start of the next redraw also empties the line drawn earlier.
    ''' </summary>
    Private _ampsDataPoints As PointCollection
    Private _maxAmpsDataPoints As PointCollection
    Private _hertzsDataPoints As PointCollection
    Private _maxhzDataPoints As PointCollection
    Private _mousePoint As Ellipse
    Private _mouseHzPoint As Ellipse

    Private _mouseAmpsValue As Double
    Private _mouseAmpsPosition As Double
    Private _mouseHertzValue As Double
    Private _mouseHertzPosition As Double

    ''' <summary>
    ''' Data-space extremes for the amps graph. They start at zero and are only widened, never
    ''' reset, so the scale keeps the widest envelope seen and always includes zero.
    ''' </summary>
    Private _dataXMax As Double = 0
    Private _dataYMax As Double = 0
    Private _dataYMin As Double = 0
    Private _dataXMin As Double = 0

    ''' <summary>
    ''' Canvas-space bounds. The Min values equal MARGIN, and the Max values are set to canvas size
    ''' minus MARGIN on each redraw.
    ''' </summary>
    Private _graphXMin As Double = 10
    Private _graphXMax As Double
    Private _graphYmin As Double = 10
    Private _graphYMax As Double
    ''' <summary>
    ''' Canvas pixels per data unit. The Y ratio is negative because canvas Y grows downward.
    ''' </summary>
    Private _xDataToGraphRatio As Double
    Private _yDataToGraphRatio As Double

    Private _dataHzXMax As Double = 0
    Private _dataHzYMax As Double = 0
    Private _dataHzYMin As Double = 0
    Private _dataHzXMin As Double = 0

    Private _graphHzXMin As Double = 10
    Private _graphHzXMax As Double
    Private _graphHzYmin As Double = 10
    Private _graphHzYMax As Double
    Private _xHzDataToGraphRatio As Double
    Private _yHzDataToGraphRatio As Double

    Private Const MARGIN As Double = 10
    Private Const MSTEP As Double = 10

    Private _windowTitle As String
    ''' <summary>
    ''' Cue-link state captured on load and written back on closing.
    ''' </summary>
    Private _linkState As Boolean

    Private _PosUnits As String
    ''' <summary>
    ''' LocalMovement must be assigned before FindMaxAndMins and MaxLine, because both read its
    ''' DriveHistory; no graph is drawn until a run is selected.
    ''' </summary>
    Sub New(ByVal movement As MotorMovement)
        InitializeComponent()
        ' Binds the soft-stop button to a command built over the show's stagehands.
        btnSoftStop.Command = New Zenletix.SpikemarkWPF.Commands.CueCommands.SoftStopCommand(Zenletix.SpikemarkCore.Show.Instance.Stagehands)

        WindowTitle = String.Format("{0} movement {1}", DirectCast(movement.Motor, Stagehand).Name, movement.ID)
        PosUnits = movement.PosUnits
        ' The sentinel extremes set here are replaced two lines later by zero readings, so the
        ' window shows zeros unless FindMaxAndMins finds runs.
        MovementMaxAmps = Amperage.MakeMin
        MovementMinAmps = Amperage.MakeMax
        MovementMaxHertz = Hertz.MakeMin
        MovementMinHertz = Hertz.MakeMax
        MovementMaxAmps = New Amperage(0, DateTime.Now, 0)
        MovementMinAmps = New Amperage(0, DateTime.Now, 0)

        _localAmpsCollection = New ObservableCollection(Of Amperage)
        _maxAmpLine = New ObservableCollection(Of Amperage)

        MovementMaxHertz = New Hertz(0, DateTime.Now, 0)
        MovementMinHertz = New Hertz(0, DateTime.Now, 0)
        _localHertzCollection = New ObservableCollection(Of Hertz)
        _maxHzLine = New ObservableCollection(Of Hertz)

        _mousePoint = New Ellipse
        _mouseHzPoint = New Ellipse
        LocalMovement = movement
        ' Set after the title and units, which PosUnits needs because its setter raises no change
        ' notification.
        Me.DataContext = Me
        FindMaxAndMins()
        MaxLine()
    End Sub

    Public Property WindowTitle() As String
        Get
            Return _windowTitle
        End Get
        Set(ByVal value As String)
            _windowTitle = value
            NotifyPropertyChanged("WindowTitle")

        End Set
    End Property
    Public Property MouseAmpsValue() As Double
        Get
            Return _mouseAmpsValue
        End Get
        Set(ByVal value As Double)
            ' Notifies only when the value moves by at least 0.01, which cuts binding updates
            ' while the mouse sweeps the graph.
            If Not (Math.Abs(value - _mouseAmpsValue) < 0.01) Then
                _mouseAmpsValue = value
                NotifyPropertyChanged("MouseAmpsValue")

            End If
        End Set
    End Property
    Public Property MouseAmpsPosition() As Double
        Get
            Return _mouseAmpsPosition
        End Get
        Set(ByVal value As Double)
            If Not (Math.Abs(value - MouseAmpsPosition) < 0.01) Then
                _mouseAmpsPosition = value
                NotifyPropertyChanged("MouseAmpsPosition")

            End If
        End Set
    End Property
    Public Property MouseHertzValue() As Double
        Get
            Return _mouseHertzValue
        End Get
        Set(ByVal value As Double)
            If Not (Math.Abs(value - _mouseHertzValue) < 0.01) Then
                _mouseHertzValue = value
                NotifyPropertyChanged("MouseHertzValue")

            End If
        End Set
    End Property
    Public Property MouseHertzPosition() As Double
        Get
            Return _mouseHertzPosition
        End Get
        Set(ByVal value As Double)
            If Not (Math.Abs(value - MouseHertzPosition) < 0.01) Then
                _mouseHertzPosition = value
                NotifyPropertyChanged("MouseHertzPosition")

            End If
        End Set
    End Property

    Public Property MovementMinAmps() As Amperage
        Get
            Return _localAmpMin
        End Get
        Set(ByVal value As Amperage)
            _localAmpMin = value
            NotifyPropertyChanged("MovementMinAmps")
        End Set
    End Property
    Public Property MovementMaxAmps() As Amperage
        Get
            Return _localAmpMax
        End Get
        Set(ByVal value As Amperage)
            _localAmpMax = value
            NotifyPropertyChanged("MovementMaxAmps")


        End Set
    End Property
    Public Property MovementMinHertz() As Hertz
        Get
            Return _localHertzMin
        End Get
        Set(ByVal value As Hertz)
            _localHertzMin = value
            NotifyPropertyChanged("MovementMinHertz")
        End Set
    End Property
    Public Property MovementMaxHertz() As Hertz
        Get
            Return _localHertzMax
        End Get
        Set(ByVal value As Hertz)
            _localHertzMax = value
            NotifyPropertyChanged("MovementMaxHertz")
        End Set
    End Property

    ''' <summary>
    ''' Set last when a run is selected or cleared, so its setter also announces the point counts of
    ''' the collections replaced just before it.
    ''' </summary>
    Public Property LocalDate() As DateTime
        Get
            Return _localDate
        End Get
        Set(ByVal value As DateTime)
            _localDate = value
            NotifyPropertyChanged("LocalDate")
            NotifyPropertyChanged("NumAmpsPoints")
            NotifyPropertyChanged("NumHertzPoints")

        End Set
    End Property
    Public Property LocalMovement() As MotorMovement
        Get
            Return _localMovement
        End Get
        Set(ByVal value As MotorMovement)
            _localMovement = value
            NotifyPropertyChanged("LocalMovement")
        End Set
    End Property
    ''' <summary>
    ''' Counts the selected run's readings. The value changes only when the collection is replaced,
    ''' which is why LocalDate raises its notification.
    ''' </summary>
    Public ReadOnly Property NumAmpsPoints()
        Get
            Return _localAmpsCollection.Count
        End Get
    End Property
    Public ReadOnly Property NumHertzPoints()
        Get
            Return _localHertzCollection.Count
        End Get
    End Property
    Public Property PosUnits() As String
        Get
            Return _PosUnits
        End Get
        Set(ByVal value As String)
            _PosUnits = value
        End Set
    End Property
    ''' <summary>
    ''' Recomputes the extremes from every run. It writes the result back to the movement only
    ''' when at least one run exists.
    ''' </summary>
    Private Sub FindMaxAndMins()

        ' With no runs, the extremes keep whatever they held before, for example the zero readings
        ' set by the constructor or by removeHistory_Click.
        If (_localMovement.DriveHistory.Count > 0) Then
            ' Starts each extreme from the opposite bound so that the first run always replaces
            ' it.
            MovementMaxAmps = Amperage.MakeMin
            MovementMinAmps = Amperage.MakeMax
            MovementMaxHertz = Hertz.MakeMin
            MovementMinHertz = Hertz.MakeMax

            For i As Integer = 0 To _localMovement.DriveHistory.Count - 1 Step 1

                If MovementMaxAmps.Value < _localMovement.DriveHistory(i).MaxAmps.Value Then
                    MovementMaxAmps = _localMovement.DriveHistory(i).MaxAmps
                End If
                ' Minimums below zero are ignored. If every run's minimum is negative, the MakeMax
                ' sentinel stays and is written back to the movement.
                If MovementMinAmps.Value > _localMovement.DriveHistory(i).MinAmps.Value And _localMovement.DriveHistory(i).MinAmps.Value >= 0.0 Then
                    MovementMinAmps = _localMovement.DriveHistory(i).MinAmps
                End If


                If MovementMaxHertz.Value < _localMovement.DriveHistory(i).MaxHertz.Value Then
                    MovementMaxHertz = _localMovement.DriveHistory(i).MaxHertz
                End If
                If MovementMinHertz.Value > _localMovement.DriveHistory(i).MinHertz.Value And _localMovement.DriveHistory(i).MinHertz.Value >= 0.0 Then
                    MovementMinHertz = _localMovement.DriveHistory(i).MinHertz
                End If

            Next
            LocalMovement.MaxAmps = MovementMaxAmps
            LocalMovement.MinAmps = MovementMinAmps
            LocalMovement.MaxHertz = MovementMaxHertz
            LocalMovement.MinHertz = MovementMinHertz
        End If

    End Sub
    ''' <summary>
    ''' Selection handler for the run list. An index of -1 (nothing selected) or one past the end is
    ''' ignored.
    ''' </summary>
    Private Sub ListView_ItemClick(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        Dim indexAt As Integer = DirectCast(sender, ListView).SelectedIndex
        If indexAt >= 0 AndAlso indexAt <= _localMovement.DriveHistory.Count - 1 Then
            ' Points the local collections at the run's own readings rather than copies, so the
            ' graphs show that run's live collections.
            _localAmpsCollection = _localMovement.DriveHistory(indexAt).AmpDataPoints
            _localAmpMax = _localMovement.DriveHistory(indexAt).MaxAmps
            _localAmpMin = _localMovement.DriveHistory(indexAt).MinAmps
            _localHertzCollection = _localMovement.DriveHistory(indexAt).HertzDataPoints
            _localHertzMax = _localMovement.DriveHistory(indexAt).MaxHertz
            _localHertzMin = _localMovement.DriveHistory(indexAt).MinHertz
            ' The envelope is rebuilt before drawing because makeAmpsGraph and makeHertzGraph take
            ' their data range from it.
            MaxLine()
            makeAmpsGraph()
            makeHertzGraph()
            LocalDate = _localMovement.DriveHistory(indexAt).DateRun
        End If

    End Sub
    ''' <summary>
    ''' Removes the selected run, then clears both graphs before the extremes are recomputed from
    ''' the remaining runs.
    ''' </summary>
    Private Sub removeHistory_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim indexAt As Integer = lstAmpsHistorys.SelectedIndex
        If indexAt >= 0 AndAlso indexAt <= _localMovement.DriveHistory.Count - 1 Then

            _localMovement.DriveHistory.RemoveAt(indexAt)
            _localMovement.DriveHistory = _localMovement.DriveHistory
            ClearGraphs()
            ' Once the last run is gone, FindMaxAndMins leaves the extremes untouched, so they are
            ' reset to zero readings here.
            If _localMovement.DriveHistory.Count = 0 Then
                MovementMaxAmps = New Amperage(0, DateTime.Now, 0)
                MovementMinAmps = New Amperage(0, DateTime.Now, 0)
                MovementMaxHertz = New Hertz(0, DateTime.Now, 0)
                MovementMinHertz = New Hertz(0, DateTime.Now, 0)

            End If
            ' Marks the show's log as changed after a run is removed.
            Zenletix.SpikemarkCore.Show.Instance.IsDirtyLog = True
            FindMaxAndMins()
        End If

    End Sub
    ''' <summary>
    ''' Builds the per-position maximum envelope for amps and hertz from the readings of all runs in
    ''' DriveHistory.
    ''' </summary>
    Private Sub MaxLine()
        Dim newAmpCollectionList As New ObservableCollection(Of Amperage)
        Dim newHzCollectionList As New ObservableCollection(Of Hertz)
        _maxAmpLine = New ObservableCollection(Of Amperage)
        _maxHzLine = New ObservableCollection(Of Hertz)

        Dim newAmpCollection As New ObservableCollection(Of Amperage)
        Dim newHertzCollection As New ObservableCollection(Of Hertz)

        ' Concatenates every run's readings into one collection per quantity, rebuilding the
        ' collection on each pass.
        For Each mot In _localMovement.DriveHistory.ToList
            newAmpCollection = New ObservableCollection(Of Amperage)(newAmpCollection.Concat(mot.AmpDataPoints))
            newHertzCollection = New ObservableCollection(Of Hertz)(newHertzCollection.Concat(mot.HertzDataPoints))
        Next mot

        ' Sorting by Position first makes the groups, and so the envelope points, come out in
        ' ascending position order, which the polyline needs to draw left to right.
        Dim sorted As New ObservableCollection(Of Amperage)(newAmpCollection.OrderBy(Function(x) x.Position))
        Dim groupedData = From Amperage In sorted _
                    Group By Group_By = New With {.Position = Amperage.Position} _
                Into Count(), Itemss = Group
        Dim DataPoint As Amperage
        For Each ds In groupedData
            ' Seeded with Int32.MinValue as the comparison baseline, so the first reading in a
            ' group with a larger Value replaces it.
            DataPoint = New Amperage(Int32.MinValue, DateTime.Now, 0)
            For Each dp In ds.Itemss
                If dp.Value > DataPoint.Value Then
                    DataPoint = dp
                End If
            Next dp
            _maxAmpLine.Add(DataPoint)
        Next ds

        Dim sortedHz As New ObservableCollection(Of Hertz)(newHertzCollection.OrderBy(Function(x) x.Position))

        Dim groupedDataHz = From Hertz In sortedHz _
                    Group By Group_By = New With {.Position = Hertz.Position} _
                Into Count(), Itemss = Group


        Dim DataPointHz As Hertz
        For Each ds In groupedDataHz
            DataPointHz = New Hertz(Int32.MinValue, DateTime.Now, 0)
            For Each dp In ds.Itemss
                If dp.Value > DataPointHz.Value Then
                    DataPointHz = dp
                End If
            Next dp
            _maxHzLine.Add(DataPointHz)
        Next ds
    End Sub


    ''' <summary>
    ''' Draws the amps graph on CanvasGraph: axes with ticks, then the envelope in red, then the
    ''' selected run in gray, with the mouse marker on top.
    ''' </summary>
    Private Sub makeAmpsGraph()

        ' The marker is taken out and re-added at the end so that it stays the last child and
        ' draws above the new lines.
        If CanvasGraph.Children.Contains(_mousePoint) Then
            CanvasGraph.Children.Remove(_mousePoint)
        End If

        If Not _ampsDataPoints Is Nothing Then
            _ampsDataPoints.Clear()
        End If
        If Not _maxAmpsDataPoints Is Nothing Then
            _maxAmpsDataPoints.Clear()
        End If

        _graphXMax = CanvasGraph.Width - MARGIN
        _graphYMax = CanvasGraph.Height - MARGIN
        Dim baselineGeo As Geometry = New LineGeometry(New Point(0, _graphYMax), New Point(CanvasGraph.Width, _graphYMax))

        Dim geo As GeometryGroup = New GeometryGroup()
        geo.Children.Add(baselineGeo)

        ' X-axis ticks every MSTEP pixels. For example, a 400-wide canvas gets ticks at 20, 30, up
        ' to 390, which is 38 ticks, each 10 pixels tall across the baseline.
        For step1 As Double = _graphXMin + MSTEP To CanvasGraph.Width - MARGIN Step MSTEP
            geo.Children.Add(New LineGeometry(New Point(step1, _graphYMax - 5), New Point(step1, _graphYMax + 5)))

        Next

        Dim bpath As New Path()
        bpath.StrokeThickness = AXIS_STROKE_WIDTH
        bpath.Stroke = Brushes.DarkGray
        bpath.Data = geo
        CanvasGraph.Children.Add(bpath)

        Dim geo2 As GeometryGroup = New GeometryGroup()
        geo2.Children.Add(New LineGeometry(New Point(_graphXMin, 0), New Point(_graphXMin, CanvasGraph.Height)))

        ' Y-axis ticks every MSTEP pixels from MARGIN down to height minus MARGIN, centred on the
        ' axis line at _graphXMin.
        For step1 As Double = MARGIN To CanvasGraph.Height - MARGIN Step MSTEP
            geo2.Children.Add(New LineGeometry(New Point(_graphXMin - 5, step1), New Point(_graphXMin + 5, step1)))
        Next

        Dim bpath2 As New Path()
        bpath2.StrokeThickness = AXIS_STROKE_WIDTH
        bpath2.Stroke = Brushes.DarkGray
        bpath2.Data = geo2
        CanvasGraph.Children.Add(bpath2)

        Dim globalBrush As Brush = Brushes.DimGray
        Dim currentBrush As Brush = Brushes.Red

        ' Shared Brushes members are frozen, so the brush is cloned before its Opacity is changed.
        If currentBrush.IsFrozen = True Then currentBrush = currentBrush.Clone()
        currentBrush.Opacity = MAX_STROKE_OPACITY


        _ampsDataPoints = New PointCollection()
        _maxAmpsDataPoints = New PointCollection()

        ' The data range comes only from the envelope, which already holds the highest reading at
        ' every position of every run, so the selected run fits inside it.
        For Each newCollection In _maxAmpLine
            If newCollection.Value > _dataYMax Then
                _dataYMax = newCollection.Value
            End If

            If newCollection.Position > _dataXMax Then
                _dataXMax = newCollection.Position
            End If
            If newCollection.Position < _dataXMin Then
                _dataXMin = newCollection.Position
            End If
        Next

        ' Maps the data span onto the margins. For example, a 400-wide canvas and positions from 0
        ' to 1000 give (390 - 10) / 1000 = 0.38 pixels per unit.
        _xDataToGraphRatio = (_graphXMax - _graphXMin) / (_dataXMax - _dataXMin)
        ' For example, a 200-high canvas and values from 0 to 20 give -(190 - 10) / 20 = -9, so a
        ' value of 20 lands at Y 10 near the top.
        _yDataToGraphRatio = (_graphYMax - _graphYmin) / (_dataYMax - _dataYMin) * -1

        For step1 As Integer = 0 To _localAmpsCollection.Count - 1 Step 1

            Dim actualX As Double = _localAmpsCollection.Item(step1).Position
            Dim actualY As Double = _localAmpsCollection.Item(step1).Value
            Dim graphX As Double = ConvertToGraphXCord(actualX, False)
            Dim graphY As Double = ConvertToGraphYCord(actualY, False)
            _ampsDataPoints.Add(New Point(graphX, graphY))

        Next

        For step1 As Integer = 0 To _maxAmpLine.Count - 1 Step 1

            Dim actualX As Double = _maxAmpLine.Item(step1).Position
            Dim actualY As Double = _maxAmpLine.Item(step1).Value

            Dim graphX As Double = ConvertToGraphXCord(actualX, False)
            Dim graphY As Double = ConvertToGraphYCord(actualY, False)
            _maxAmpsDataPoints.Add(New Point(graphX, graphY))

        Next
        Dim myPolyline As New Polyline()
        myPolyline.StrokeThickness = CURRENT_STROKE_WIDTH
        myPolyline.Stroke = globalBrush
        myPolyline.Points = _ampsDataPoints


        Dim myMaxPolyline As New Polyline()
        myMaxPolyline.StrokeThickness = MAX_STROKE_WIDTH
        myMaxPolyline.Stroke = currentBrush
        myMaxPolyline.Points = _maxAmpsDataPoints
        ' The envelope is added before the run's line, so the run draws over it where they
        ' overlap.
        CanvasGraph.Children.Add(myMaxPolyline)
        CanvasGraph.Children.Add(myPolyline)

        Dim mouseBrush As Brush = Brushes.DarkOrange
        _mousePoint.Fill = mouseBrush
        _mousePoint.Width = 5
        _mousePoint.Height = 5
        CanvasGraph.Children.Add(_mousePoint)


    End Sub
    ''' <summary>
    ''' Same drawing steps as makeAmpsGraph, applied to FrequencyGraph and the hertz fields; the
    ''' True flag selects the hertz ratios in the Convert functions.
    ''' </summary>
    Private Sub makeHertzGraph()
        If FrequencyGraph.Children.Contains(_mouseHzPoint) Then
            FrequencyGraph.Children.Remove(_mouseHzPoint)
        End If

        If Not _hertzsDataPoints Is Nothing Then
            _hertzsDataPoints.Clear()
        End If
        If Not _maxhzDataPoints Is Nothing Then
            _maxhzDataPoints.Clear()
        End If

        _graphHzXMax = FrequencyGraph.Width - MARGIN
        _graphHzYMax = FrequencyGraph.Height - MARGIN
        Dim baselineGeo As Geometry = New LineGeometry(New Point(0, _graphHzYMax), New Point(FrequencyGraph.Width, _graphHzYMax))

        Dim geo As GeometryGroup = New GeometryGroup()
        geo.Children.Add(baselineGeo)

        For step1 As Double = _graphHzXMin + MSTEP To FrequencyGraph.Width - MARGIN Step MSTEP
            geo.Children.Add(New LineGeometry(New Point(step1, _graphHzYMax - 5), New Point(step1, _graphHzYMax + 5)))

        Next

        Dim bpath As New Path()
        bpath.StrokeThickness = AXIS_STROKE_WIDTH
        bpath.Stroke = Brushes.DarkGray
        bpath.Data = geo
        FrequencyGraph.Children.Add(bpath)

        Dim geo2 As GeometryGroup = New GeometryGroup()
        geo2.Children.Add(New LineGeometry(New Point(_graphHzXMin, 0), New Point(_graphHzXMin, FrequencyGraph.Height)))

        For step1 As Double = MARGIN To FrequencyGraph.Height - MARGIN Step MSTEP
            geo2.Children.Add(New LineGeometry(New Point(_graphHzXMin - 5, step1), New Point(_graphHzXMin + 5, step1)))
        Next

        Dim bpath2 As New Path()
        bpath2.StrokeThickness = AXIS_STROKE_WIDTH
        bpath2.Stroke = Brushes.DarkGray
        bpath2.Data = geo2
        FrequencyGraph.Children.Add(bpath2)

        Dim globalBrush As Brush = Brushes.DimGray
        Dim currentBrush As Brush = Brushes.Red

        If currentBrush.IsFrozen = True Then currentBrush = currentBrush.Clone()
        currentBrush.Opacity = MAX_STROKE_OPACITY


        _hertzsDataPoints = New PointCollection()
        _maxhzDataPoints = New PointCollection()

        ' Like the amps range, these extremes only ever widen across calls.
        For Each newCollection In _maxHzLine
            If newCollection.Value > _dataHzYMax Then
                _dataHzYMax = newCollection.Value
            End If

            If newCollection.Position > _dataHzXMax Then
                _dataHzXMax = newCollection.Position
            End If
            If newCollection.Position < _dataHzXMin Then
                _dataHzXMin = newCollection.Position
            End If
        Next

        _xHzDataToGraphRatio = (_graphHzXMax - _graphHzXMin) / (_dataHzXMax - _dataHzXMin)
        _yHzDataToGraphRatio = (_graphHzYMax - _graphHzYmin) / (_dataHzYMax - _dataHzYMin) * -1

        For step1 As Integer = 0 To _localHertzCollection.Count - 1 Step 1

            Dim actualX As Double = _localHertzCollection.Item(step1).Position
            Dim actualY As Double = _localHertzCollection.Item(step1).Value
            Dim graphX As Double = ConvertToGraphXCord(actualX, True)
            Dim graphY As Double = ConvertToGraphYCord(actualY, True)
            _hertzsDataPoints.Add(New Point(graphX, graphY))

        Next

        For step1 As Integer = 0 To _maxHzLine.Count - 1 Step 1

            Dim actualX As Double = _maxHzLine.Item(step1).Position
            Dim actualY As Double = _maxHzLine.Item(step1).Value

            Dim graphX As Double = ConvertToGraphXCord(actualX, True)
            Dim graphY As Double = ConvertToGraphYCord(actualY, True)
            _maxhzDataPoints.Add(New Point(graphX, graphY))

        Next
        Dim myPolyline As New Polyline()
        myPolyline.StrokeThickness = CURRENT_STROKE_WIDTH
        myPolyline.Stroke = globalBrush

        myPolyline.Points = _hertzsDataPoints



        Dim myMaxPolyline As New Polyline()
        myMaxPolyline.StrokeThickness = MAX_STROKE_WIDTH
        myMaxPolyline.Stroke = currentBrush
        myMaxPolyline.Points = _maxhzDataPoints
        FrequencyGraph.Children.Add(myMaxPolyline)
        FrequencyGraph.Children.Add(myPolyline)

        Dim mouseBrush As Brush = Brushes.DarkOrange
        _mouseHzPoint.Fill = mouseBrush
        _mouseHzPoint.Width = 5
        _mouseHzPoint.Height = 5
        FrequencyGraph.Children.Add(_mouseHzPoint)

    End Sub
    ''' <summary>
    ''' Empties the selection state and redraws. Through the shared point collections, this also
    ''' blanks the lines from earlier drawings.
    ''' </summary>
    Private Sub ClearGraphs()
        _localAmpsCollection = New ObservableCollection(Of Amperage)
        _localAmpMax = New Amperage(0, DateTime.Now, 0)
        _localAmpMin = New Amperage(0, DateTime.Now, 0)
        _localHertzCollection = New ObservableCollection(Of Hertz)
        _localHertzMax = New Hertz(0, DateTime.Now, 0)
        _localHertzMin = New Hertz(0, DateTime.Now, 0)
        LocalDate = Nothing
        MaxLine()
        makeAmpsGraph()
        makeHertzGraph()

    End Sub
    ''' <summary>
    ''' Snaps the orange marker to the plotted amps point nearest the cursor and shows its reading
    ''' converted back to data units.
    ''' </summary>
    Private Sub CanvasGraph_OnMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim p As Point = e.GetPosition(CanvasGraph)
        Dim cord As New PointCollection()

        If Not _ampsDataPoints Is Nothing Then

            For Each graphPoint In _ampsDataPoints

                ' A point is a candidate only when it lies within a tenth of the canvas width
                ' horizontally from the cursor; on a 500-wide canvas, that is 50 pixels.
                If Math.Abs(graphPoint.X - p.X - 0) < CanvasGraph.Width / 10 Then
                    cord.Add(graphPoint)
                End If


                ' The nearest search runs again after each point is examined. The last pass sees
                ' every candidate, so the marker ends on the overall nearest one.
                Dim closestPoint As New Point(Double.PositiveInfinity, Double.PositiveInfinity)
                For Each coordinate In cord
                    closestPoint = IsPointCloser(closestPoint, coordinate, p)
                Next
                ' Infinity remains only when no candidate has been collected yet, and then the
                ' marker is not moved.
                If closestPoint.X <> Double.PositiveInfinity Then
                    Canvas.SetLeft(_mousePoint, closestPoint.X - _mousePoint.Width / 2)
                    Canvas.SetTop(_mousePoint, closestPoint.Y - _mousePoint.Height / 2)
                    MouseAmpsValue = ConvertToActualYValue(closestPoint.Y, False)
                    MouseAmpsPosition = ConvertToActualXValue(closestPoint.X, False)
                End If
            Next
        End If
    End Sub
    Private Sub FrequencyGraph_OnMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim p As Point = e.GetPosition(FrequencyGraph)
        Dim cord As New PointCollection()
        If Not _hertzsDataPoints Is Nothing Then

            For Each graphPoint In _hertzsDataPoints

                If Math.Abs(graphPoint.X - p.X - 0) < FrequencyGraph.Width / 10 Then
                    cord.Add(graphPoint)
                End If


                Dim closestPoint As New Point(Double.PositiveInfinity, Double.PositiveInfinity)
                For Each coordinate In cord
                    closestPoint = IsPointCloser(closestPoint, coordinate, p)
                Next
                If closestPoint.X <> Double.PositiveInfinity Then
                    Canvas.SetLeft(_mouseHzPoint, closestPoint.X - _mouseHzPoint.Width / 2)
                    Canvas.SetTop(_mouseHzPoint, closestPoint.Y - _mouseHzPoint.Height / 2)
                    MouseHertzValue = ConvertToActualYValue(closestPoint.Y, True)
                    MouseHertzPosition = ConvertToActualXValue(closestPoint.X, True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns whichever of the two points is nearer to the cursor by straight-line distance. A tie
    ''' keeps the current closest point.
    ''' </summary>
    Private Function IsPointCloser(ByVal closestPoint As Point, ByVal closePoint As Point, ByVal currentCordinates As Point) As Point

        Dim xDistance As Double = currentCordinates.X - closestPoint.X
        Dim yDistance As Double = currentCordinates.Y - closestPoint.Y

        Dim xClosePointDistance As Double = currentCordinates.X - closePoint.X
        Dim yClosePointDistance As Double = currentCordinates.Y - closePoint.Y
        Dim closestPointDistance As Double = (xDistance ^ 2.0 + yDistance ^ 2.0) ^ 0.5
        Dim closePointDist As Double = (xClosePointDistance ^ 2.0 + yClosePointDistance ^ 2.0) ^ 0.5

        If closePointDist < closestPointDistance Then
            Return closePoint
        Else
            Return closestPoint
        End If
    End Function

    ''' <summary>
    ''' Shifts by the data minimum, scales by the ratio and offsets by the left margin. For example,
    ''' position 500 with a 0 minimum and a 0.38 ratio maps to 10 + 190 = 200.
    ''' </summary>
    Private Function ConvertToGraphXCord(ByVal actualX As Double, ByVal hz As Boolean) As Double

        If hz Then
            Return ((actualX - _dataHzXMin) * _xHzDataToGraphRatio) + _graphHzXMin
        Else
            Return ((actualX - _dataXMin) * _xDataToGraphRatio) + _graphXMin

        End If

    End Function
    ''' <summary>
    ''' The result is anchored at the bottom margin and runs upward through the negative ratio. For
    ''' example, a value of 10 with a -9 ratio maps to 190 - 90 = 100.
    ''' </summary>
    Private Function ConvertToGraphYCord(ByVal actualY As Double, ByVal hz As Boolean)
        If hz Then
            Return (((actualY - _dataHzYMin) * _yHzDataToGraphRatio) + _graphHzYMax)
        Else
            Return (((actualY - _dataYMin) * _yDataToGraphRatio) + _graphYMax)
        End If

    End Function
    ''' <summary>
    ''' Inverse of ConvertToGraphXCord. It uses the ratios from the last redraw, so it is only
    ''' meaningful after a graph has been drawn.
    ''' </summary>
    Private Function ConvertToActualXValue(ByVal graphX As Double, ByVal hz As Boolean) As Double
        If hz Then
            Return ((graphX - _graphHzXMin) / _xHzDataToGraphRatio) + _dataHzXMin
        Else
            Return ((graphX - _graphXMin) / _xDataToGraphRatio) + _dataXMin
        End If

    End Function
    ''' <summary>
    ''' Inverse of ConvertToGraphYCord. For example, Y 100 gives (100 - 190) / -9 + 0 = 10.
    ''' </summary>
    Private Function ConvertToActualYValue(ByVal graphY As Double, ByVal hz As Boolean)
        If hz Then
            Return ((graphY - _graphHzYMax) / _yHzDataToGraphRatio) + _dataHzYMin
        Else
            Return ((graphY - _graphYMax) / _yDataToGraphRatio) + _dataYMin
        End If

    End Function


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' With CallerMemberName, a call without an argument passes the calling member's name. Every
    ''' call in this class passes an explicit name.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<CallerMemberName()> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Loads the movement, pauses the UI thread for 150 ms, logs the drive's stats for it and then
    ''' runs it.
    ''' </summary>
    Private Sub btnRunMovement_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LocalMovement.Load()
        System.Threading.Thread.Sleep(150)
        LocalMovement.Motor.Drive.LogStats(LocalMovement)

        LocalMovement.Run()
    End Sub

    Private Sub AmpsHistory_OnLoaded(sender As Object, e As RoutedEventArgs)
        ' Remembers the current cue-link state before switching all links off for as long as the
        ' window is open.
        _linkState = CueLinks.SharedGlobalCueLink.Instance.AllLinksEnabled
        Zenletix.SpikemarkCore.CueLinks.SharedGlobalCueLink.Instance.AllLinksEnabled = False
    End Sub

    Private Sub AmpsHistory_OnClosing(sender As Object, e As CancelEventArgs)
        Zenletix.SpikemarkCore.CueLinks.SharedGlobalCueLink.Instance.AllLinksEnabled = _linkState
    End Sub

End Class
