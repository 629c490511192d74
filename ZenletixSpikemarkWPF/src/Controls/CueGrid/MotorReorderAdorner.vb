' Draws a thin, half-transparent vertical insertion bar over a StagehandControl at the mouse's x
' position, with a small triangle at the top and bottom. The same file defines Column, which the
' cue grid sorts by Index. Column asks CueGridLogic for its cells and works out a desired width
' from their natural measured sizes and its header's.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore

Namespace Controls.CueGrid
Public Class MotorReorderAdorner
    Inherits Adorner
    Private ReadOnly _left As Double
    Private ReadOnly _top As Double
    Private ReadOnly _width As Double
    Private ReadOnly _height As Double

    ''' <summary>
    ''' The bar is centred on the mouse: with mouseX 100 and width 2, _left is 99, so the bar spans
    ''' x 99 to 101.
    ''' </summary>
    Public Sub New(target As StagehandControl, mouseX As Double)
        MyBase.New(target)
        _width = 2
        _height = target.ActualHeight
        _left = mouseX - _width / 2
        _top = 4
    End Sub

    Protected Overrides Sub OnRender(drawingContext As Media.DrawingContext)
        MyBase.OnRender(drawingContext)

        ' The bar starts at y 4 and ends 4 short of the bottom, leaving room for the arrow tips.
        ' For a height of 60 the rectangle is (99, 4, 2, 52).
        Dim rectBar As New Rect(_left, _top, _width, _height - 8)
        Dim topBeginPoint As New Point(_left - 4, 0)
        Dim bottomBeginPoint As New Point(_left - 4, _height)

        ' Each arrow is a closed triangle. With _left 99 the top one is (95,0), (105,0), (100,5),
        ' so it points down at the bar. The bottom one mirrors it: (95,60), (105,60), (100,55).
        Dim topArrowLines() As LineSegment = {
            New LineSegment(New Point(_left + 6, 0), isStroked:=True),
            New LineSegment(New Point(_left + _width / 2, 5), True)
        }
        Dim bottomArrowLines() As LineSegment = {
            New LineSegment(New Point(_left + 6, _height), isStroked:=True),
            New LineSegment(New Point(_left + _width / 2, _height - 5), True)
        }

        Dim topPathFigures() As PathFigure = {
            New PathFigure(topBeginPoint, topArrowLines, True)
        }

        Dim bottomPathFigures() As PathFigure = {
            New PathFigure(bottomBeginPoint, bottomArrowLines, True)
        }

        ' One mid-grey brush at 50% opacity fills the bar and both triangles, with no outline pen.
        Dim rectBrush As New Media.SolidColorBrush(Media.Color.FromRgb(100, 100, 100))
        rectBrush.Opacity = 0.5
        drawingContext.DrawRectangle(rectBrush, Nothing, rectBar)
        drawingContext.DrawGeometry(rectBrush, Nothing, New PathGeometry(topPathFigures))
        drawingContext.DrawGeometry(rectBrush, Nothing, New PathGeometry(bottomPathFigures))

    End Sub
End Class

#Region "Row/ColumnBase Class"
''' <summary>
''' Represents one cue-grid column. CompareTo orders columns by Index, so sorting a list of columns
''' puts them in index order.
''' </summary>
Public Class Column
    Inherits BaseComponent
    Implements IComparable(Of Column)

    Private _index As Double
    Public Property Header As IGridCell
        Get
            Return _header
        End Get
        Set(value As IGridCell)
            If value Is _header Then Exit Property
            _header = value
            ' Replacing the header asks the grid logic to resize around the new header cell.
            _logic.ForceCellResize(Header)
        End Set
    End Property
    Public Property Index As Double
        Get
            Return _index
        End Get
        Set(value As Double)
            If value = _index Then Exit Property
            _index = value
            NotifyPropertyChanged(NameOf(Index))
        End Set
    End Property
    Public ReadOnly Property Cells As List(Of IGridCell)
        Get
            ' Cells are not stored here; each read asks the grid logic for a new list.
            Return _logic.GetColumnCells(Me)
        End Get
    End Property
    Private _desiredWidth As Double
    Public ReadOnly Property DesiredWidth As Double
        Get
            Return _desiredWidth
        End Get
    End Property
    ''' <summary>
    ''' Measuring with infinite space gives each presenter its natural width. The result is the
    ''' widest of all the cells and the header, so Header must be set before this runs.
    ''' </summary>
    Public Sub RecomputeDesiredWidth()
        Dim cellWidth As Double = 0
        Dim tsize As New Size(Double.PositiveInfinity, Double.PositiveInfinity)
        For Each c In Cells
            c.Presenter.Measure(tsize)
            cellWidth = Math.Max(cellWidth, c.Presenter.DesiredSize.Width)
        Next
        _header.Presenter.Measure(tsize)
        _desiredWidth = Math.Max(cellWidth, _header.Presenter.DesiredSize.Width)
    End Sub
    ''' <summary>
    ''' A cell wider than the current maximum simply raises it: 80 with a new 120 gives 120 without
    ''' a scan. Otherwise the cell may have been the widest and then shrunk, so the whole maximum is
    ''' rebuilt.
    ''' </summary>
    Public Sub RecomputeDesiredWidth(newCell As IGridCell)
        Dim tsize As New Size(Double.PositiveInfinity, Double.PositiveInfinity)
        newCell.Presenter.Measure(tsize)
        If newCell.Presenter.DesiredSize.Width > _desiredWidth Then
            _desiredWidth = newCell.Presenter.DesiredSize.Width
        Else
            RecomputeDesiredWidth()
        End If
    End Sub

    Public Function CompareTo(other As Column) As Integer Implements IComparable(Of Column).CompareTo
        Return Index.CompareTo(other.Index)
    End Function
    ''' <summary>
    ''' Supplies the column's cells and the resize requests; it is set only by the constructor.
    ''' </summary>
    Private _logic As CueGridLogic
    Public Sub New(logic As CueGridLogic)
        _logic = logic
    End Sub
    Private _header As IGridCell
End Class

#End Region
End Namespace
