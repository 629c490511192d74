Imports Ab3d.Common
Imports Ab3d.Visuals
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

''' <summary>
''' A cylinder of radius 0.5 and height 1 with its base at the origin. The shared scale
''' stretches it to the width, height and length in _size.
''' </summary>
Public Class CylinderScenery
    Inherits BaseSceneryVisual

    Public Overrides ReadOnly Property Scenery As ModelVisual3D
        Get
            Return _scenery
        End Get
    End Property
    Private _scenery As CylinderVisual3D

    ''' <summary>
    ''' The Y rotation does not change a round shape. It decides which way the segment corners
    ''' face, which shows on low, faceted side counts.
    ''' </summary>
    Const ROTATION_OFFSET As Double = 90

    Private _sides As Integer = 0
    Private _dyanmicSides As Boolean = True

    ''' <summary>
    ''' Constructs a _scenery with sides optimized to provide greater signal visibility from fewer sides.<br></br>
    ''' </summary>
    ''' <param name="sceneryDims"></param>
    ''' <param name="baseTransform">The transformation applied to the visual, typically in matrix form <c>u,v,w</c></param>
    Public Sub New(sceneryDims As Size3D, baseTransform As Transform3D, Optional sizeMultiplier As Double = 1)
        MyBase.New(sceneryDims, baseTransform, sizeMultiplier)

        Dim transformGroup As New Transform3DGroup()
        ' Rotation is applied before scale, and there is no offset transform, because
        ' BottomCenterPosition already puts the base at y 0.
        transformGroup.Children.Add(
            New RotateTransform3D(New AxisAngleRotation3D(Constants.YAxis, ROTATION_OFFSET)))
        transformGroup.Children.Add(_scaleTransform)

        '' to calculate our initial sides upon generation and provide a nice circular shape with proper density for a visible scale outline
        _sides = CalculateSides()

        _scenery = New CylinderVisual3D() With {
                        .BottomCenterPosition = New Point3D(0, 0, 0),
                        .Radius = 0.5,
                        .Height = 1.0,
                        .Material = New DiffuseMaterial(Brushes.Blue),
                        .Transform = transformGroup,
                        .Segments = _sides
                    }

        Visual.Children.Add(_scenery)

        SetSceneryVisibility(True)
    End Sub

    ''' <summary>
    ''' Constructs a _scenery with a static side-count as provided to the constructor
    ''' </summary>
    Public Sub New(sceneryDims As Size3D, baseTransform As Transform3D, sides As Integer, Optional sizeMultiplier As Double = 1)
        MyBase.New(sceneryDims, baseTransform, sizeMultiplier)

        Dim transformGroup As New Transform3DGroup()
        transformGroup.Children.Add(
            New RotateTransform3D(New AxisAngleRotation3D(Constants.YAxis, ROTATION_OFFSET)))
        transformGroup.Children.Add(_scaleTransform)

        _sides = sides
        ' A fixed side count turns off recalculation on resize. IsSmooth False shows the sides
        ' as flat faces.
        _dyanmicSides = False

        _scenery = New CylinderVisual3D() With {
                        .BottomCenterPosition = New Point3D(0, 0, 0),
                        .Radius = 0.5,
                        .Height = 1.0,
                        .Material = New DiffuseMaterial(Brushes.Blue),
                        .Transform = transformGroup,
                        .Segments = sides,
                        .IsSmooth = False
                    }

        Visual.Children.Add(_scenery)

        SetSceneryVisibility(True)
    End Sub

    ''' <summary>
    ''' After this call, resizing never changes the side count again.
    ''' </summary>
    Public Overrides Sub SetScenerySides(sides As Integer)
        _sides = sides
        _dyanmicSides = False
        _scenery.Segments = sides
        _scenery.IsSmooth = False
    End Sub

    ''' <summary>
    ''' Updates the side count if <see cref="_dyanmicSides"/> is true when a length update occurs to preserve the scaling and roundedness of the cylinder as it scales up and down.
    ''' </summary>
    ''' <param name="length"></param>
    Public Overrides Sub SetLength(length As Double)
        MyBase.SetLength(length)
        ' During the base constructor this field is still False, because field initialisers
        ' run after MyBase.New. _scenery is therefore not touched before it exists.
        If _dyanmicSides Then
            ' Invoke runs synchronously on the UI thread. Segments are only changed there,
            ' even when a size is set from another thread.
            GetADispatcher().Invoke(New Action(Sub()
                                                   _scenery.Segments = CalculateSides()
                                               End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Updates the side count if <see cref="_dyanmicSides"/> is true when a width update occurs to preserve the scaling and roundedness of the cylinder as it scales up and down.
    ''' </summary>
    ''' <param name="width"></param>
    Public Overrides Sub SetWidth(width As Double)
        MyBase.SetWidth(width)
        If _dyanmicSides Then
            GetADispatcher().Invoke(New Action(Sub()
                                                   _scenery.Segments = CalculateSides()
                                               End Sub))
        End If
    End Sub

    ''' <inheritdoc cref="ISceneryVisual.SetSceneryVisibility"/>
    Public Overrides Sub SetSceneryVisibility(isVisible As Boolean)
        _scenery.IsVisible = isVisible
    End Sub

    ''' <inheritdoc cref="ViewModels.Visuals.IMaterialTarget.UpdateColor(SolidColorBrush)"/>
    Public Overrides Sub UpdateColor(color As SolidColorBrush)
        _scenery.Material = New DiffuseMaterial(color)
    End Sub

    ''' <inheritdoc cref="ViewModels.Visuals.IMaterialTarget.UpdateMaterial(Material)"/>
    Public Overrides Sub UpdateMaterial(material As Material)
        _scenery.Material = material
    End Sub

    ''' <summary>
    ''' Calculates the number of sides to utilize for a cylinder to maintain its properties as it is scaled up and down.
    ''' </summary>
    ''' <returns></returns>
    Private Function CalculateSides() As Integer
        ' The count is based on the larger of width and length, at three segments per unit,
        ' clamped to between 10 and 100. For example, width 2 and length 5 give 15; 2 and 2
        ' give 6, which is raised to 10; a length of 40 gives 120, which is capped at 100.
        Dim sides = 0
        '' the largest value between width and length, to ensure proper spacing is kept in point count as it scales
        sides = CType(Math.Max(_size.X, _size.Z) * 3, Integer)
        sides = Math.Max(10, Math.Min(100, sides))
        Return sides
    End Function

End Class
