' Draws one spike as an orange cone with its point at the origin, topped by an orange sphere,
' inside a single ModelVisual3D whose Transform places it in the scene. UpdateHeight stretches the
' cone and lifts the sphere so the two stay touching.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Ab3d.Visuals
Public Class SpikeVisual
    Private Const SPHERE_RADIUS As Double = 0.25
    Private Const HEIGHT_ADDITION As Double = 0.5

    Private _Visual As New ModelVisual3D
    Private _sphere As SphereVisual3D
    Private _cone As ConeVisual3D

    Public ReadOnly Property Visual As ModelVisual3D
        Get
            Return _Visual
        End Get
    End Property

    Public Sub New()
        _sphere = New SphereVisual3D()
        _sphere.CenterPosition = New Point3D(0, 0.75, 0)
        _sphere.Radius = SPHERE_RADIUS
        _sphere.Material = New DiffuseMaterial(Brushes.Orange)

        _cone = New ConeVisual3D()
        _cone.BottomRadius = 0
        _cone.TopRadius = SPHERE_RADIUS
        _cone.Height = 0.5
        _cone.BottomCenterPosition = New Point3D(0, 0, 0)
        _cone.Material = New DiffuseMaterial(Brushes.Orange)

        Visual.Children.Add(_sphere)
        Visual.Children.Add(_cone)
    End Sub
    Public Sub New(height As Double)
        Me.New()
        UpdateHeight(height)
    End Sub
    Public Sub New(height As Double, transform As Transform3D)
        Me.New(height)
        Visual.Transform = transform
    End Sub

    Public Sub UpdateHeight(height As Double)
        ' Negative heights clamp to 0. For height 2, the cone is 2.5 tall and the sphere centre
        ' sits at 2.75, so the sphere's bottom meets the cone's top at 2.5.
        height = Math.Max(0, height)
        _sphere.CenterPosition = New Point3D(0, height + HEIGHT_ADDITION + SPHERE_RADIUS, 0)
        _cone.Height = HEIGHT_ADDITION + height
    End Sub

    Public Sub UpdateTransform(transform As Transform3D)
        Visual.Transform = transform
    End Sub
End Class
