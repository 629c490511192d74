' Wraps a WPF Polygon, a closed outline, whose points, stroke, dash pattern and fill are bound to
' this object's properties, so assigning a property reshapes or restyles the drawn area.
' Construction follows a fixed order: colour and a solid dash pattern first, then the points, then
' the shape built once by Build. Last comes a transparent fill, delivered through its binding.
' FillColor accepts any Brush, which lets MakeHatched swap the fill for a tiled diagonal-stripe
' brush instead of a solid colour.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace TrajectoryGraph
    Public Class GraphPolygon
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private _color As SolidColorBrush
        Private _fillColor As Brush
        Private _strokeDashArray As DoubleCollection
        Private _linePoints As PointCollection
        Private _Line As Shapes.Shape
        ''' <summary>
        ''' Keeps the brush built by the latest MakeHatched call; each call replaces it.
        ''' </summary>
        Private _hatchBrush As DrawingBrush
        Public Sub New()
            Me.New(New PointCollection)
        End Sub

        ''' <summary>
        ''' Color and StrokeDashArray are set before Build because its initializer copies them;
        ''' FillColor reaches the shape only through the binding.
        ''' </summary>
        Public Sub New(points As PointCollection)
            Color = Brushes.Black
            MakeSolid()
            LinePoints = points
            Line = Build()
            FillColor = Brushes.Transparent
        End Sub

        Public Property Color As SolidColorBrush
            Get
                Return _color
            End Get
            Set(ByVal value As SolidColorBrush)
                _color = value
                NotifyPropertyChanged()
            End Set
        End Property

        Public Property FillColor As Brush
            Get
                Return _fillColor
            End Get
            Set(ByVal value As Brush)
                _fillColor = value
                NotifyPropertyChanged()
            End Set
        End Property

        Public Property StrokeDashArray As DoubleCollection
            Get
                Return _strokeDashArray
            End Get
            Set(ByVal value As DoubleCollection)
                _strokeDashArray = value
                NotifyPropertyChanged()
            End Set
        End Property

        Public Property LinePoints As PointCollection
            Get
                Return _linePoints
            End Get
            Set(ByVal value As PointCollection)
                _linePoints = value
                NotifyPropertyChanged()
            End Set
        End Property

        Public Property Line As Shapes.Shape
            Get
                Return _Line
            End Get
            Set(ByVal value As Shapes.Shape)
                _Line = value
            End Set
        End Property

        Public Sub MakeDotted()
            StrokeDashArray = New DoubleCollection()
            StrokeDashArray.Add(2)
            StrokeDashArray.Add(2)
            StrokeDashArray.Add(2)
            StrokeDashArray.Add(2)
        End Sub

        ''' <summary>
        ''' The tile is a 10 by 10 square holding one line from its bottom-left corner (0,10) to its
        ''' top-right corner (10,0). Repeating the tile joins these lines into 45-degree stripes,
        ''' one per tile, 10 units apart along each axis.
        ''' </summary>
        Public Sub MakeHatched(fillBrush As SolidColorBrush)
            Dim geometry As New GeometryGroup()
            geometry.Children.Add(New LineGeometry(New Point(0, 10), New Point(10, 0)))

            Dim drawing As New GeometryDrawing()
            drawing.Geometry = geometry
            ' The stripe is 1 unit wide and takes its colour from the argument, independent of
            ' Color, so outline and hatching can differ.
            drawing.Pen = New Pen(fillBrush, 1)

            _hatchBrush = New DrawingBrush(drawing)
            _hatchBrush.TileMode = TileMode.Tile
            ' Absolute viewport units fix each tile at 10 by 10 device-independent units, so
            ' stripe spacing does not scale with the polygon's size.
            _hatchBrush.Viewport = New Rect(0, 0, 10, 10)
            _hatchBrush.ViewportUnits = BrushMappingMode.Absolute

            ' Assigning through the property raises PropertyChanged, which switches the bound Fill
            ' to the hatch.
            FillColor = _hatchBrush
        End Sub
        ''' <summary>
        ''' Only resets the dash pattern. A hatch set by MakeHatched stays until FillColor is
        ''' assigned again.
        ''' </summary>
        Public Sub MakeSolid()
            StrokeDashArray = New DoubleCollection()
        End Sub

        ''' <summary>
        ''' A Polygon joins its last point back to the first, so the outline is closed, unlike the
        ''' Polyline used for lines.
        ''' </summary>
        Private Function Build() As Shapes.Shape
            Dim trajectoryLine As New Shapes.Polygon() With {
                .Stroke = Color,
                .StrokeDashArray = StrokeDashArray
            }

            Dim lineBinding As New Binding("LinePoints") With {
                .Source = Me
            }
            BindingOperations.SetBinding(trajectoryLine, Shapes.Polygon.PointsProperty, lineBinding)

            Dim colorBinding As New Binding("Color") With {
                .Source = Me
            }
            BindingOperations.SetBinding(trajectoryLine, Shapes.Shape.StrokeProperty, colorBinding)

            Dim strokeDashBinding As New Binding("StrokeDashArray") With {
                .Source = Me
            }
            BindingOperations.SetBinding(trajectoryLine, Shapes.Shape.StrokeDashArrayProperty, strokeDashBinding)

            Dim fillBinding As New Binding("FillColor") With {
                .Source = Me
            }
            BindingOperations.SetBinding(trajectoryLine, Shapes.Shape.FillProperty, fillBinding)

            Return trajectoryLine
        End Function

        Private Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
