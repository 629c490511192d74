' Collects the amperage readings from every movement's stats into one list, groups them by
' position and, for each position with at least four readings, fits a least-squares slope of
' reading value against time. Each slope is written to the activity log. The constructor runs this
' analysis once, right after InitializeComponent. Separate sets of fields hold the data ranges,
' graph bounds and scaling ratios for an amps graph and a hertz graph. The coordinate functions
' use those fields to convert between data values and graph positions in both directions.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Zenletix.SpikemarkCore

Public Class DriveHisotryAnalyze

    Private _localAmpsStatsHisotry As ObservableCollection(Of MotorMovementStats)

    Private _mousePoint As Ellipse

    Private _mouseHzPoint As Ellipse

    Private _mouseAmpsValue As Double

    Private _mouseAmpsPosition As Double

    Private _mouseHertzValue As Double

    Private _mouseHertzPosition As Double

    Private _ampPoints As ObservableCollection(Of Amperage)

    Private _dataXMax As Double = 0
    Private _dataYMax As Double = 0
    Private _dataYMin As Double = 0
    Private _dataXMin As Double = 0
    Private _graphXMin As Double = 10
    Private _graphXMax As Double
    Private _graphYmin As Double = 10
    Private _graphYMax As Double

    Private _ampsDataPoints As PointCollection

    ''' <summary>
    ''' Graph units per data unit. The ConvertToGraph functions multiply by this ratio and the
    ''' ConvertToActual functions divide by it, so a zero ratio makes the inverse conversions return
    ''' Infinity or NaN.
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
    Private Const MSTEP As Double = 10 'Control Magnetic Step

    Public Sub New(movement As ObservableCollection(Of MotorMovementStats))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _localAmpsStatsHisotry = movement
        ' This collection must exist before GenerateList runs, because GenerateList concatenates
        ' onto it, and Concat on Nothing would throw.
        _ampPoints = New ObservableCollection(Of Amperage)

        GenerateList()

    End Sub

    Private Sub GenerateList()
        For Each movementStats In _localAmpsStatsHisotry
            ' The collection is rebuilt on each pass, so the readings of all movements end up in
            ' one list, in movement order.
            _ampPoints = New ObservableCollection(Of Amperage)(_ampPoints.Concat(movementStats.AmpDataPoints))
        Next

        'Group things by position
        Dim groupedPoints = From x In _ampPoints
                            Group By Name = New With {Key .Position = x.Position} Into Count(), Itemss = Group

        For Each group In groupedPoints
            Dim timeStampList As New List(Of Double)
            Dim valuesList As New List(Of Double)
            ' Groups of three or fewer readings are skipped. This also keeps StandardDeviation
            ' from ever receiving an empty list, on which Average would throw.
            If group.Count > 3 Then

                For Each myItems In group.Itemss
                    ' ToOADate gives days as a Double, kept with its fraction of a day so
                    ' readings taken within one day still have distinct x values.
                    timeStampList.Add(myItems.TimeStamp.ToOADate)
                    valuesList.Add(myItems.Value)
                Next

                Dim xSD = StandardDeviation(timeStampList)
                Dim ySD = StandardDeviation(valuesList)
                Dim mean_x = timeStampList.Average
                Dim mean_y = valuesList.Average


                Dim xDifferences As New List(Of Double)
                Dim yDifferences As New List(Of Double)

                For Each xItem In timeStampList
                    xDifferences.Add(xItem - mean_x)
                Next
                For Each yItem In valuesList
                    yDifferences.Add(yItem - mean_y)
                Next

                Dim product = 0.0
                For i As Integer = 0 To xDifferences.Count - 1

                    product += xDifferences(i) * yDifferences(i)
                Next

                Dim sampleSquaredX As Double = 0.0
                Dim samepleSquaredY As Double = 0.0
                For i As Integer = 0 To xDifferences.Count - 1
                    sampleSquaredX += xDifferences(i) * xDifferences(i)
                    samepleSquaredY += yDifferences(i) * yDifferences(i)
                Next
                Dim slope As Double
                ' A zero squared sum means every timestamp or every value in the group is
                ' identical, so the slope is set to 0 rather than dividing by zero.
                If sampleSquaredX > 0 And samepleSquaredY > 0 Then
                    ' Product over the root of both squared sums is the correlation r, and r times
                    ' ySD/xSD reduces to product/sampleSquaredX, the least-squares slope in value
                    ' units per day. Example: times 0, 1, 2, 3 with values 1, 3, 5, 7 give product
                    ' 10 and squared sums 5 and 20. That makes r equal 1, with SDs √1.25 and √5,
                    ' so the slope is 2.
                    slope = ((product / (Math.Sqrt(sampleSquaredX * samepleSquaredY))) * (ySD / xSD))
                Else
                    slope = 0
                End If
                'Only worry about good fits
                If xSD > 0 And ySD > 0 Then

                    ' Only positions whose timestamps and values both vary are logged. The
                    ' position comes from the anonymous grouping key.
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, String.Format("Slope: {0}, Position: {1}-", slope, group.Name.Position), TraceEventType.Information))

                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Computes the population standard deviation by averaging the squared deviations, dividing by
    ''' n rather than n-1. Example: 2, 4, 4, 4, 5, 5, 7, 9 has mean 5 and a squared-deviation mean
    ''' of 4, giving 2.
    ''' </summary>
    Private Function StandardDeviation(data As List(Of Double)) As Double
        'The mean of all the diagjonal distances from the average
        Dim avg = data.Average()


        Dim average_deviations_squared As New List(Of Double)

        For Each Value In data

            average_deviations_squared.Add(Math.Pow(Value - avg, 2))
        Next
        Return Math.Sqrt(average_deviations_squared.Average)

    End Function
    ''' <summary>
    ''' Same calculation for integer data. The average is a Double, so the deviations are not
    ''' truncated.
    ''' </summary>
    Private Function StandardDeviation(data As List(Of Integer)) As Double
        'The mean of all the diagjonal distances from the average
        Dim avg = data.Average()


        Dim average_deviations_squared As New List(Of Double)

        For Each Value In data

            average_deviations_squared.Add(Math.Pow(Value - avg, 2))
        Next
        Return Math.Sqrt(average_deviations_squared.Average)

    End Function
    Private Sub ListView_ItemClick(sender As ListView, e As SelectionChangedEventArgs)

        Dim itemIndex As Integer = sender.SelectedIndex

    End Sub
    Private Sub makeAmpsGraph()

    End Sub

    ''' <summary>
    ''' Shifts by the data minimum, scales by the ratio, then offsets by the graph's left bound.
    ''' Example: with ratio 2, data minimum 5 and graph minimum 10, x = 8 maps to 16.
    ''' </summary>
    Private Function ConvertToGraphXCord(ByVal actualX As Double, hz As Boolean) As Double
        If hz = True Then
            Return (actualX - _dataHzXMin) * _xHzDataToGraphRatio + _graphHzXMin
        Else
            Return (actualX - _dataXMin) * _xDataToGraphRatio + _graphXMin
        End If
    End Function

    ''' <summary>
    ''' Applies the same shift and scale on the Y axis, but anchored at the graph Y maximum, so the
    ''' data minimum lands exactly on _graphYMax or _graphHzYMax.
    ''' </summary>
    Private Function ConvertToGraphYCord(ByVal actualY As Double, hz As Boolean)
        If hz = True Then
            Return (actualY - _dataHzYMin) * _yHzDataToGraphRatio + _graphHzYMax
        Else
            Return (actualY - _dataYMin) * _yDataToGraphRatio + _graphYMax
        End If
    End Function


    ''' <summary>
    ''' Inverse of ConvertToGraphXCord. With the numbers above, 16 maps back to 8.
    ''' </summary>
    Private Function ConvertToActualXValue(ByVal graphX As Double, hz As Boolean) As Double
        If hz = True Then
            Return (graphX - _graphHzXMin) / _xHzDataToGraphRatio + _dataHzXMin
        Else
            Return (graphX - _graphXMin) / _xDataToGraphRatio + _dataXMin
        End If

    End Function
    ''' <summary>
    ''' Inverse of ConvertToGraphYCord. It uses the same Y-maximum anchor, so a round trip returns
    ''' the original value when the ratio is nonzero.
    ''' </summary>
    Private Function ConvertToActualYValue(ByVal graphY As Double, hz As Boolean)
        If hz = True Then
            Return (graphY - _graphHzYMax) / _yHzDataToGraphRatio + _dataHzYMin
        Else
            Return (graphY - _graphYMax) / _yDataToGraphRatio + _dataYMin
        End If
    End Function

End Class
