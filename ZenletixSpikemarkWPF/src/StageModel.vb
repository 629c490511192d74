' Renders the stage as a flat, half-transparent box sized by Width, Depth and Height, with a thin
' gray bar raised by half the height as a selection marker. Each of the three dependency
' properties routes through a shared callback and an instance handler to InvalidateModel.
' OnUpdateModel rebuilds both pieces and shifts them together as one frozen group.
Imports Petzold.Media3D
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public Class StageModel
    Inherits ModelBase

    Public Shared DEFAULT_WIDTH As Double = 75.0
    Public Shared DEFAULT_HEIGHT As Double = 0.5
    Public Shared DEFAULT_DEPTH As Double = 50.0

    ''' <summary>
    ''' A new stage measures 55 wide, 30 deep and 0.5 high until these properties are set.
    ''' </summary>
    Public Shared WidthProperty As DependencyProperty =
       DependencyProperty.Register("Width",
                                   GetType(Double),
                                   GetType(StageModel),
                                   New PropertyMetadata(55.0, AddressOf OnWidthChanged))

    Public Shared DepthProperty As DependencyProperty =
       DependencyProperty.Register("Depth",
                                   GetType(Double),
                                   GetType(StageModel),
                                   New PropertyMetadata(30.0, AddressOf OnDepthChanged))

    Public Shared HeightProperty As DependencyProperty =
       DependencyProperty.Register("Height",
                                   GetType(Double),
                                   GetType(StageModel),
                                   New PropertyMetadata(0.5, AddressOf OnHeightChanged))

    ''' <summary>
    ''' The constructor builds the mesh from the registered defaults so _mesh is ready before any
    ''' update, and marks the stage as a drop target.
    ''' </summary>
    Public Sub New()
        Dim mesh As BoxMesh

        mesh = New BoxMesh()
        mesh.Width = Me.Width
        mesh.Height = Me.Height
        mesh.Depth = Me.Depth
        _mesh = mesh.Geometry
        _mesh.Freeze()
        Me.AllowDrop = True
    End Sub

    ''' <summary>
    ''' Each call creates a fresh mesh rather than editing the frozen one, since a frozen geometry
    ''' cannot be changed.
    ''' </summary>
    Protected Overrides Sub OnUpdateModel()
        Dim mesh As BoxMesh

        mesh = New BoxMesh()
        mesh.Width = Me.Width
        mesh.Height = Me.Height
        mesh.Depth = Me.Depth
        _mesh = mesh.Geometry
        _mesh.Freeze()

        ' selection dot
        Dim selectBoxMesh As New BoxMesh
        ' The marker is a 0.1 by 0.1 bar spanning the full Depth, lifted by Height/2 relative to
        ' the stage box.
        selectBoxMesh.Width = 0.1
        selectBoxMesh.Height = 0.1
        selectBoxMesh.Depth = Me.Depth
        selectBoxMesh.Freeze()
        Dim selectBoxModel As New GeometryModel3D(selectBoxMesh.Geometry, New DiffuseMaterial(Brushes.Gray))

        selectBoxModel.Transform = New TranslateTransform3D(0, Me.Height / 2, 0)

        ' The whole group shifts down by Height/2 and back by Depth/2; with the defaults that is y
        ' −0.25 and z −15.
        Dim grid_transform As New TranslateTransform3D(0, -Me.Height / 2, -Me.Depth / 2)
        ' Alpha 125 of 255 makes the stage surface about half transparent.
        Dim semiTransparentRedMaterial As New DiffuseMaterial(New SolidColorBrush(Color.FromArgb(125, 165, 200, 255)))

        Dim group As New Model3DGroup

        group.Children.Add(New GeometryModel3D(_mesh, semiTransparentRedMaterial))

        group.Children.Add(selectBoxModel)
        group.Transform = grid_transform
        group.Freeze()

        Me.Visual3DModel = group
    End Sub

    Public Property Width As Double
        Get
            Return GetValue(WidthProperty)
        End Get
        Set(value As Double)
            SetValue(WidthProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' This shared callback runs for any StageModel whose Width changes. It unboxes both values and
    ''' forwards them to the instance handler, as the Depth and Height callbacks do.
    ''' </summary>
    Private Shared Sub OnWidthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim baseModel = CType(d, StageModel)

        Dim oldValue = CType(e.OldValue, Double)
        Dim newValue = CType(e.NewValue, Double)

        baseModel.OnWidthChanged(oldValue, newValue)
    End Sub

    ''' <summary>
    ''' The values are ignored; every size change simply marks the model for rebuilding.
    ''' </summary>
    Protected Sub OnWidthChanged(oldValue As Double, newValue As Double)
        InvalidateModel()
    End Sub


    Public Property Depth As Double
        Get
            Return GetValue(DepthProperty)
        End Get
        Set(value As Double)
            SetValue(DepthProperty, value)
        End Set
    End Property


    Private Shared Sub OnDepthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim baseModel = CType(d, StageModel)

        Dim oldValue = CType(e.OldValue, Double)
        Dim newValue = CType(e.NewValue, Double)

        baseModel.OnDepthChanged(oldValue, newValue)
    End Sub

    Protected Sub OnDepthChanged(oldValue As Double, newValue As Double)
        InvalidateModel()
    End Sub

    Public Property Height As Double
        Get
            Return GetValue(HeightProperty)
        End Get
        Set(value As Double)
            SetValue(HeightProperty, value)
        End Set
    End Property


    Private Shared Sub OnHeightChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim baseModel = CType(d, StageModel)

        Dim oldValue = CType(e.OldValue, Double)
        Dim newValue = CType(e.NewValue, Double)

        baseModel.OnHeightChanged(oldValue, newValue)
    End Sub

    Protected Sub OnHeightChanged(oldValue As Double, newValue As Double)
        InvalidateModel()
    End Sub

End Class
