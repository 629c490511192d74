' Wraps a WPF Polyline whose points, stroke brush, dash pattern and fill are bound to this
' object's properties, so callers change the drawn line by assigning properties instead of
' touching the shape. The constructor sets the colour and a solid dash pattern, stores the points
' and creates the shape once through Build. It then sets a transparent fill, which reaches the
' shape through its binding. Callers place Line in a panel and afterwards drive it through
' LinePoints, Color, FillColor and MakeDotted/MakeSolid.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace TrajectoryGraph.GraphParts
	Public Class GraphLine
		Implements INotifyPropertyChanged

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private _color As SolidColorBrush
        Private _fillColor As SolidColorBrush
        Private _strokeDashArray As DoubleCollection
        Private _linePoints As PointCollection
        Private _Line As Shapes.Shape


        ''' <summary>
        ''' Starts with an empty point collection, so nothing is drawn until LinePoints is replaced.
        ''' </summary>
        Public Sub New()
            Me.New(New PointCollection)
        End Sub

        ''' <summary>
        ''' Build copies Color and StrokeDashArray in its initializer, so both are set before it
        ''' runs. FillColor is set afterwards and reaches the shape only through its binding.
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

        Public Property FillColor As SolidColorBrush
            Get
                Return _fillColor
            End Get
            Set(ByVal value As SolidColorBrush)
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

        ''' <summary>
        ''' Created once by the constructor and not notified, so replacing it does not swap a shape
        ''' already placed in a panel.
        ''' </summary>
        Public Property Line As Shapes.Shape
            Get
                Return _Line
            End Get
            Set(ByVal value As Shapes.Shape)
                _Line = value
            End Set
        End Property

        ''' <summary>
        ''' Dash values are in multiples of the stroke thickness, so 2,2,2,2 draws dashes two
        ''' thicknesses long with equal gaps. A new collection is assigned rather than editing the
        ''' bound one.
        ''' </summary>
        Public Sub MakeDotted()
            StrokeDashArray = New DoubleCollection()
            StrokeDashArray.Add(2)
            StrokeDashArray.Add(2)
            StrokeDashArray.Add(2)
            StrokeDashArray.Add(2)
        End Sub

        ''' <summary>
        ''' An empty dash array draws a continuous stroke, which undoes MakeDotted.
        ''' </summary>
        Public Sub MakeSolid()
            StrokeDashArray = New DoubleCollection()
        End Sub


        ''' <summary>
        ''' The initializer values are replaced by the bindings set below, and those bindings then
        ''' keep the Polyline following every later property assignment.
        ''' </summary>
        Private Function Build() As Shapes.Shape
            Dim trajectoryLine As New Shapes.Polyline() With {
                .Stroke = Color,
                .StrokeDashArray = StrokeDashArray
            }

            Dim lineBinding As New Binding("LinePoints") With {
                .Source = Me
            }
            BindingOperations.SetBinding(trajectoryLine, Shapes.Polyline.PointsProperty, lineBinding)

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
            ' A Polyline with a non-transparent Fill shades the region its points enclose, as if
            ' the last point were joined to the first.
            BindingOperations.SetBinding(trajectoryLine, Shapes.Shape.FillProperty, fillBinding)

            Return trajectoryLine
        End Function

        ''' <summary>
        ''' CallerMemberName supplies the setter's property name, matching the binding paths in
        ''' Build.
        ''' </summary>
        Private Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
