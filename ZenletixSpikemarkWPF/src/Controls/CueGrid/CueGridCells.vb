' Lays out and draws the cell area of the cue grid as a WPF panel, driven by a CueGridLogic.
' Change events from the logic keep the panel's children matched to the logic's cells and
' invalidate layout. Measure walks the logic's columns and rows and caches each one's left or top
' edge, center and column width in dictionaries keyed by header data. Arrange then looks up each
' cell's header objects in those caches, so measure must run first. Render draws light gray lines
' through each row and column center.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Markup

Namespace Controls.CueGrid
Public Class CueGridCells
    Inherits Panel

    ''' <summary>
    ''' The instance built here gets no event handlers; the panel only follows logic changes once an
    ''' instance is assigned through LogicController.
    ''' </summary>
    Public Sub New(ByVal selectionManager As ViewModels.IStagehandSelectionManager)
        _logic = New CueGridLogic(selectionManager)
    End Sub

    Public Property LogicController As CueGridLogic
        Get
            Return _logic
        End Get
        Set(ByVal value As CueGridLogic)
            ' Reassigning the same instance returns early so its handlers are not attached twice;
            ' the old instance loses its handlers before the swap so it stops driving this panel.
            If value Is _logic Then Return

            If Not _logic Is Nothing Then
                RemoveHandler _logic.PropertyChanged, AddressOf LogicUpdated
                RemoveHandler _logic.CellsNeedResize, AddressOf NeedResize
            End If

            _logic = value

            AddHandler _logic.PropertyChanged, AddressOf LogicUpdated
            AddHandler _logic.CellsNeedResize, AddressOf NeedResize
        End Set
    End Property


    ''' <summary>
    ''' Acts only on the Cells property: it adds presenters for logic cells not yet shown, drops
    ''' children whose cell has left the logic, then requests a new measure, arrange and render.
    ''' </summary>
    Private Sub LogicUpdated(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("Cells") Then
            For Each cell In _logic.Cells
                If Not Children.Contains(CType(cell, UIElement)) Then
                    Children.Add(CType(cell.Presenter, UIElement))
                End If
            Next

            'Any UI elements in Children that no longer show up in Logic should be removed
            Dim keep = _logic.Cells.ToDictionary(Function(cell) cell)
            ' Walking backward keeps RemoveAt from shifting indices not yet visited. ToDictionary
            ' above throws if the logic lists the same cell twice.
            For i = Children.Count - 1 To 0 Step -1
                If Not keep.ContainsKey(CType(Children(i), IGridCell)) Then
                    Children.RemoveAt(i)
                End If
            Next

            Me.InvalidateMeasure()
            Me.InvalidateArrange()
            Me.InvalidateVisual()
        End If
    End Sub


    Private Sub NeedResize(ByVal sender As Object, ByVal e As EventArgs)
        Me.InvalidateMeasure()
        Me.InvalidateArrange()
        Me.InvalidateVisual()
    End Sub

    Protected Overrides Function MeasureOverride(ByVal availableSize As Size) As Size

        ' The caches are rebuilt each pass so rows and columns gone from the logic leave no stale
        ' entries.
        _colCenters.Clear()
        _colLefts.Clear()
        _colWidths.Clear()

        ' Measure every cell so its desired size is current before rows and columns are sized.
        For Each child As UIElement In Children
            ' Infinite space lets each cell report its natural size, which arrange later reads
            ' back as DesiredSize.
            child.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Next

        'For this pass, walk the columns and rows, get the desired sizes,
        'and track how much space they take up in terms of height and width.
        _sizeChildrenTotal = New Size(0, 0)
        For Each item As Column In _logic.Columns
            Dim dw = item.DesiredWidth
            ' Positions accumulate left to right: widths 80 and 120 give lefts 0 and 80, centers
            ' 40 and 140, and a total width of 200.
            _colCenters(item.Header.Data) = _sizeChildrenTotal.Width + dw / 2
            _colLefts(item.Header.Data) = _sizeChildrenTotal.Width
            _colWidths(item.Header.Data) = dw

            _sizeChildrenTotal.Width += dw
        Next

        _rowCenters.Clear()
        _rowTops.Clear()

        For Each item As Row In _logic.Rows
            Dim dh = item.DesiredHeight
            _rowCenters(item.Header.Data) = _sizeChildrenTotal.Height + dh / 2
            _rowTops(item.Header.Data) = _sizeChildrenTotal.Height

            _sizeChildrenTotal.Height += dh
        Next

        ' The summed widths and heights are returned whatever availableSize offers.
        Return _sizeChildrenTotal

    End Function

    Private Dim _sizeChildrenTotal As Size

    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size

        Dim arrangedPoint As Point = New Point(0, 0)

        For Each child As UIElement In Children
            ' The cell's RowHeaderObject and ColumnHeaderObject must be keys cached by the last
            ' measure, or the dictionary lookups throw.
            Dim gridCell = CType(child, IGridCell)

            If TypeOf (gridCell) Is EmptyMovementControl Then
                ' Empty movement controls are centered on both axes: a column center of 140 and a
                ' desired width of 30 give x = 125.
                arrangedPoint = New Point(GetColCenter(gridCell), GetRowCenter(gridCell))
                arrangedPoint.X -= child.DesiredSize.Width / 2
                arrangedPoint.Y -= child.DesiredSize.Height / 2
                child.Arrange(New Rect(arrangedPoint, child.DesiredSize))
            Else
                'Put the cell at the column's left edge, vertically centered on the row
                arrangedPoint = New Point(GetColLeft(gridCell), GetRowCenter(gridCell) - child.DesiredSize.Height / 2)
                ' Other cells span the full column width at their own height: column left 80,
                ' width 120, row center 50 and height 20 give the rect (80, 40, 120, 20).
                child.Arrange(New Rect(arrangedPoint, GetMaxCellSize(gridCell)))
            End If
        Next

        Return finalSize
    End Function

    ''' <summary>
    ''' Draws a 2-pixel line through the middle of each row across the total column width, and
    ''' through the middle of each column down the total row height. As the panel's own drawing it
    ''' lies beneath the cells. The totals are summed again here rather than taken from the measure
    ''' cache.
    ''' </summary>
    Protected Overrides Sub OnRender(ByVal dc As DrawingContext)

        Dim linePoint As Point = New Point(0, 0)
        Dim lightGrayPen As Pen = New Pen(Brushes.LightGray, 2)

        Dim totalHeight As Double
        For Each row As Row In _logic.Rows
            totalHeight += row.DesiredHeight
        Next
        Dim totalWidth As Double
        For Each col As Column In _logic.Columns
            totalWidth += col.DesiredWidth
        Next

        For Each row As Row In _logic.Rows
            Dim rowCenter = New Point(linePoint.X, linePoint.Y + row.DesiredHeight / 2)
            dc.DrawLine(lightGrayPen, rowCenter, New Point(totalWidth, rowCenter.Y))


            linePoint.Y += row.DesiredHeight
        Next

        linePoint = New Point(0, 0)
        For Each col As Column In _logic.Columns
            Dim colCenter = New Point(linePoint.X + col.DesiredWidth / 2, linePoint.Y)
            dc.DrawLine(lightGrayPen, colCenter, New Point(colCenter.X, totalHeight))

            linePoint.X += col.DesiredWidth
        Next

    End Sub



    Private Dim _logic As CueGridLogic


    Private Dim _resizing As Boolean = False
    ''' <summary>
    ''' Caches filled by MeasureOverride and read by ArrangeOverride, keyed by the rows' and
    ''' columns' header Data objects.
    ''' </summary>
    Private _rowCenters As New Dictionary(Of Object, Double)
    Private _colCenters As New Dictionary(Of Object, Double)
    Private _rowTops As New Dictionary(Of Object, Double)
    Private _colLefts As New Dictionary(Of Object, Double)
    Private _colWidths As New Dictionary(Of Object, Double)
    ''' <summary>
    ''' Get the height at which this cell's row top is.
    ''' </summary>
    Private Function GetRowTop(ByVal cell As IGridCell) As Double
        Return _rowTops(cell.RowHeaderObject)
    End Function
    ''' <summary>
    '''  Get the height at which the middle of this row's cell is
    ''' </summary>
    Private Function GetRowCenter(ByVal cell As IGridCell) As Double
        Return _rowCenters(cell.RowHeaderObject)
    End Function

    ''' <summary>
    ''' Get the left position at which this cell's left edge is
    ''' </summary>
    Private Function GetColLeft(ByVal cell As IGridCell) As Double
        Return _colLefts(cell.ColumnHeaderObject)
    End Function

    ''' <summary>
    ''' Get the left position at which this cell's center is
    ''' </summary>
    Private Function GetColCenter(ByVal cell As IGridCell) As Double
        Return _colCenters(cell.ColumnHeaderObject)
    End Function

    ''' <summary>
    ''' Width comes from the cell's column and height from its presenter's desired size.
    ''' </summary>
    Private Function GetMaxCellSize(ByVal cell As IGridCell) As Size
        Return New Size(_colWidths(cell.ColumnHeaderObject), cell.Presenter.DesiredSize.Height)
    End Function
End Class
End Namespace
