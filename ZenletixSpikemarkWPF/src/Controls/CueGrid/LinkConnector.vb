' Draws a link between two cue rows as a curved line ending in an arrowhead, backed by a single
' Path. Callers set StartPoint and EndPoint, and reading Presenter rebuilds the Path geometry from
' them. The same Path instance is returned each time. The parent and child cues of the wrapped
' link serve as the row keys for the two ends.
Imports Zenletix.SpikemarkCore.CueLinks
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input

Namespace Controls.CueGrid
    Public Class LinkConnector
        Implements IRowConnector

        Private _link As Zenletix.SpikemarkCore.CueLinks.BaseCueLink
        Private _startPoint As New Point
        Private _endPoint As New Point
        ''' <summary>
        ''' WithEvents lets the click handler below attach to this path.
        ''' </summary>
        Private WithEvents _path As Path

        Public Sub New(link As BaseCueLink, logic As CueGridLogic)
            MyBase.New()
            _link = link
            _path = New Path
            _path.Stroke = Media.Brushes.DarkGray
            _path.StrokeThickness = 2

        End Sub

        Public ReadOnly Property ChildRowHeaderObject As Object Implements IRowConnector.ChildRowHeaderObject
            Get
                Return _link.ChildCue

            End Get
        End Property

        Public Property Data As Object Implements IRowConnector.Data
            Get
                Return _link
            End Get
            Set(value As Object)
                ' The value is assigned without a type check, so anything that is not a
                ' BaseCueLink fails on conversion.
                If value IsNot _link Then
                    _link = value
                End If
            End Set
        End Property

        Public Property EndPoint As Point Implements IRowConnector.EndPoint
            Get
                Return _endPoint
            End Get
            Set(value As Point)
                ' Setting a point does not redraw, so the change only shows when Presenter is read
                ' again.
                If value <> _endPoint Then
                    _endPoint = value
                End If
            End Set
        End Property

        Public ReadOnly Property ParentRowHeaderObject As Object Implements IRowConnector.ParentRowHeaderObject
            Get
                Return _link.ParentCue

            End Get
        End Property

        Public ReadOnly Property Presenter As System.Windows.Shapes.Shape Implements IRowConnector.Presenter
            Get


                Dim bezierLink As New QuadraticBezierSegment()

                Dim control1 As New Point()

                ' The control point sits at the vertical midpoint, pulled left of X=0 by a quarter
                ' of half the gap. Start (0,100) and end (0,300) give diffY 100 and control
                ' (-25,200), bowing the curve to the left.
                Dim diffY As Double = Math.Abs(_startPoint.Y - _endPoint.Y) / 2
                control1.Y = Math.Min(_startPoint.Y, _endPoint.Y) + diffY
                control1.X = -diffY * 0.25

                bezierLink.Point1 = control1
                bezierLink.Point2 = _endPoint

                Dim bezierPath As New PathFigure()
                bezierPath.StartPoint = _startPoint
                bezierPath.Segments.Add(bezierLink)

                Dim arrowSeg As New PolyLineSegment()


                ' The arrowhead starts out pointing straight down, with its wings 20 above the tip
                ' and 2.5 to each side.
                arrowSeg.Points.Add(New Point(_endPoint.X + 2.5, _endPoint.Y - 20))
                arrowSeg.Points.Add((New Point(_endPoint.X - 2.5, _endPoint.Y - 20)))
                arrowSeg.Points.Add(_endPoint)

                ' A quadratic Bezier's end tangent runs from the control point to the end, so the
                ' wings are turned from straight down to that direction. With control (-25,200)
                ' and end (0,300) the angle is about -14 degrees.
                Dim v1 As Vector = _endPoint - New Point(EndPoint.X, EndPoint.Y - 10)
                Dim v2 As Vector = _endPoint - control1
                v1.Normalize()
                v2.Normalize()


                Dim rotate As New RotateTransform(Vector.AngleBetween(v1, v2), _endPoint.X, _endPoint.Y)

                arrowSeg.Points(0) = rotate.Transform(arrowSeg.Points(0))
                arrowSeg.Points(1) = rotate.Transform(arrowSeg.Points(1))



                ' The arrowhead is a separate open figure running from the tip through both wings
                ' back to the tip, so it is stroked but not joined to the curve.
                Dim arrowPath As New PathFigure()
                arrowPath.StartPoint = _endPoint
                arrowPath.Segments.Add(arrowSeg)

                Dim geometry As New PathGeometry()
                geometry.Figures.Add(bezierPath)
                geometry.Figures.Add(arrowPath)
                _path.Data = geometry

                Return _path
            End Get
        End Property

        Public Property StartPoint As Point Implements IRowConnector.StartPoint
            Get
                Return _startPoint
            End Get
            Set(value As Point)
                If value <> _startPoint Then
                    _startPoint = value
                End If
            End Set
        End Property

        Private Sub _path_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles _path.PreviewMouseLeftButtonDown
            MessageBox.Show("you clicked on the link from cue #" & _link.ParentCue.ID & " to cue #" & _link.ChildCue.ID)
        End Sub

        ''' <summary>
        ''' Expects a figure whose first segment is a PolyLineSegment. That segment's points are
        ''' replaced and the figure is closed.
        ''' </summary>
        Private Function CalculateArrow(arrow As PathFigure, pt1 As Point, pt2 As Point) As PathFigure
            Dim arrowHeadAngle As Integer = 35
            'arrowHeadAngle sets the angle created by the arrowHead.

            Dim rt As New Matrix()

            Dim offset1 As Vector = pt1 - pt2
            offset1.Normalize()
            ' The offset is a 25-unit vector pointing from pt2 back toward pt1.
            offset1 *= 25

            Dim seg As PolyLineSegment = CType(arrow.Segments(0), PolyLineSegment)
            seg.Points.Clear()

            rt.Rotate(arrowHeadAngle / 2)
            arrow.StartPoint = pt1 + (offset1 * rt)
            seg.Points.Add(pt2)
            ' Rotate accumulates, so after the earlier +17.5 this leaves a net -17.5 degrees, the
            ' mirror of the first side.
            rt.Rotate(-arrowHeadAngle)
            seg.Points.Add(pt2 + (offset1 * rt))
            arrow.IsClosed = True
            Return arrow

        End Function


    End Class

End Namespace
