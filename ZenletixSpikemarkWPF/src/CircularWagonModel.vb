' Draws a wagon as a cylinder plus a box-shaped arrow, both turned about the vertical axis by
' PositionOffset degrees. GenerateCylinderMesh rebuilds the cylinder in _cyl from Diameter and
' Height. It runs in the constructor and in both change handlers before the model is invalidated,
' because OnUpdateModel only reads _cyl's geometry. Fill and ArrowFill supply the two materials,
' and the arrow's opacity follows the fill opacity.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Imports Petzold.Media3D


Public Class CircularWagonModel
    Inherits WagonModelBase

    ''' <summary>
    ''' Cached cylinder, replaced whenever Diameter or Height changes. OnUpdateModel only reads it
    ''' and never recomputes it.
    ''' </summary>
    Private _cyl As New Cylinder

    Public Shared DiameterProperty As DependencyProperty = _
            DependencyProperty.Register("Diameter", _
            GetType(Double), _
            GetType(CircularWagonModel), _
            New PropertyMetadata(1.0, AddressOf OnDiameterChanged))

    Public Sub New()
        GenerateCylinderMesh()
        Fill = New SolidColorBrush(Colors.LightSalmon)
        ArrowFill = New SolidColorBrush(Colors.LightSalmon)
    End Sub

    Public Property Diameter() As Double
        Get
            Return GetValue(DiameterProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(DiameterProperty, value)
        End Set
    End Property

    Private Shared Sub OnDiameterChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim m As CircularWagonModel = d
        Dim oldValue As Double = e.OldValue
        Dim newValue As Double = e.NewValue
        m.OnDiameterChanged(oldValue, newValue)
    End Sub

    ''' <summary>
    ''' The mesh is regenerated before invalidating so the next update reads the new size.
    ''' Subclasses may override this to skip the cylinder.
    ''' </summary>
    Protected Overridable Sub OnDiameterChanged(ByVal oldValue As Double, ByVal newValue As Double)
        GenerateCylinderMesh()
        Me.InvalidateModel()

    End Sub

    ''' <summary>
    ''' Gets or sets the Brush used to fill the edges of the wagon
    ''' </summary>
    ''' <value>The Brush to fill the wagon's edges</value>
    ''' <returns>The Brush used to fill the wagon's edges</returns>
    Public Property ArrowFill() As Brush
        Get
            Return GetValue(ArrowFillProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(ArrowFillProperty, value)
        End Set
    End Property

    Public Shared ArrowFillProperty As DependencyProperty = _
            DependencyProperty.Register("ArrowFill", _
            GetType(Brush), _
            GetType(CircularWagonModel), _
            New PropertyMetadata(Brushes.LightSalmon, AddressOf OnArrowFillChanged))

    Private Shared Sub OnArrowFillChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim m As CircularWagonModel = d
        m.InvalidateModel()
    End Sub

    Protected Overrides Sub OnHeightChanged(ByVal oldValue As Double, ByVal newValue As Double)
        GenerateCylinderMesh()
        Me.InvalidateModel()

    End Sub

    Private Sub GenerateCylinderMesh()
        'to be called from the OnDiameterChanged and OnHeightChanged handlers
        Dim radius As Double = Me.Diameter / 2
        _cyl = New Cylinder
        _cyl.Radius1 = radius
        _cyl.Radius2 = radius
        _cyl.Point1 = New Point3D(0, 0, 0)
        ' The cylinder stands on the origin and rises Height units up the Y axis. With Diameter 1,
        ' both end radii are 0.5.
        _cyl.Point2 = New Point3D(0, Me.Height, 0)

    End Sub

    Protected Overrides Sub OnFillOpacityChanged(ByVal oldOpacity As Double, ByVal newOpacity As Double)
        MyBase.OnFillOpacityChanged(oldOpacity, newOpacity)
        ' This changes the arrow brush in place so the arrow fades along with the body.
        ArrowFill.Opacity = newOpacity

    End Sub

    Protected Overrides Sub OnUpdateModel()

        Dim radius As Double = Me.Diameter / 2

        'Make the cylinder model
        Dim cylgm3d As New GeometryModel3D
        cylgm3d.Geometry = _cyl.Geometry
        cylgm3d.Material = New DiffuseMaterial(Fill)

        'Make the arrow model
        Dim arrowMesh As New BoxMesh
        arrowMesh.Depth = 0.25
        ' The arrow is one unit wider than the radius and 0.125 taller than the wagon. With
        ' Diameter 1 and Height 1 it is 1.5 wide and 1.125 high.
        arrowMesh.Width = radius + 1
        Dim arrowHeight As Double = Me.Height + 0.125
        arrowMesh.Height = arrowHeight

        Dim arrowModel As New GeometryModel3D
        Dim arrowTransforms As New Transform3DGroup
        arrowModel.Geometry = arrowMesh.Geometry
        arrowModel.Material = New DiffuseMaterial(ArrowFill)

        ' Shifts the arrow by half the radius along X and lifts it by half its height, which is
        ' 0.25 and 0.5625 for the values above.
        arrowTransforms.Children.Add( _
            New TranslateTransform3D(radius / 2, arrowHeight / 2, 0))
        arrowTransforms.Children.Add( _
            New RotateTransform3D(New AxisAngleRotation3D( _
                New Vector3D(0, 1, 0), 0)))
        arrowModel.Transform = arrowTransforms

        'Add the cylinder and arrow models in a model group
        Dim modelGroup3d As New Model3DGroup
        modelGroup3d.Children.Add(cylgm3d)
        modelGroup3d.Children.Add(arrowModel)

        ' AxisAngleRotation3D takes degrees, so PositionOffset places the whole wagon that many
        ' degrees around the Y axis.
        modelGroup3d.Transform = _
            New RotateTransform3D(New AxisAngleRotation3D( _
                New Vector3D(0, 1, 0), Me.PositionOffset))

        Visual3DModel = modelGroup3d

    End Sub

End Class
