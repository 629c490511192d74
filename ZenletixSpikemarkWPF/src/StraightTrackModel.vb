Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Petzold.Media3D
Imports Zenletix.SpikemarkCore

Public Class StraightTrackModel
    Inherits ModelBase

    Public Shared LengthProperty As DependencyProperty =
        DependencyProperty.Register("Length",
                                    GetType(Double),
                                    GetType(StraightTrackModel),
                                    New PropertyMetadata(0.0R, AddressOf OnLengthChanged))


    ''' <summary>
    ''' Radius 0.125 gives a track 0.25 thick. The mesh is built once here and only transformed
    ''' later.
    ''' </summary>
    Public Sub New()
        Dim defaultMesh As New Cylinder
        defaultMesh.Radius1 = 0.125
        defaultMesh.Radius2 = 0.125
        _mesh = defaultMesh.Geometry
        _mesh.Freeze()

        'set default value
        Me.Fill = New SolidColorBrush(Colors.CornflowerBlue)
    End Sub

    Public Property Length As Double
        Get
            Return GetValue(LengthProperty)
        End Get
        Set(value As Double)
            SetValue(LengthProperty, value)
        End Set
    End Property

    Private Shared Sub OnLengthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim baseModel = CType(d, StraightTrackModel)
        baseModel.InvalidateModel()
    End Sub

    ''' <summary>
    ''' Straight tracks can only be opaque to allow correct 
    ''' mouse selection.
    ''' </summary>
    ''' <param name="oldOpacity">The old value of FillOpacity</param>
    ''' <param name="newOpacity">The new value of FillOpacity</param>
    Protected Overrides Sub OnFillOpacityChanged(oldOpacity As Double, newOpacity As Double)
        ' The track is visible only when Doubles.AreEqual accepts the opacity as 1 within 0.001.
        ' Otherwise it is collapsed rather than drawn translucent.
        If (Doubles.AreEqual(newOpacity, 1, 0.001)) Then
            Me.Visibility = Windows.Visibility.Visible
        Else
            Me.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    Protected Overrides Sub OnUpdateModel()
        MyBase.OnUpdateModel()

        ' This stretches the mesh along its own Y axis. With the default Length of 0 the track has
        ' no extent.
        Dim scale As New ScaleTransform3D(1.0, Length, 1.0)

        ' by default the coordinate axes are like this. we need to rotate the axes correctly.
        '
        '      y                     
        '      |_ x                  -z
        '     /                       |_ x
        '    z
        '
        Dim rotate As New RotateTransform3D With {
            .Rotation = New AxisAngleRotation3D(New Vector3D(0, 0, 1), -90)
        }

        ' do scale first, then rotate
        Dim group As New Transform3DGroup
        ' Transform3DGroup applies its children in order. The -90 degree turn about Z maps +Y onto
        ' +X. If the scale came after the rotation, it would stretch the thickness instead of the
        ' length.
        group.Children.Add(scale)
        group.Children.Add(rotate)
        Dim model As New GeometryModel3D With {
            .Geometry = _mesh,
            .Material = New DiffuseMaterial(Me.Fill),
            .Transform = group
        }
        Me.Visual3DModel = model
    End Sub
End Class
