' Draws a circular track as a torus whose ring radius follows the Diameter dependency property and
' whose tube radius is fixed at 0.125. Changing Diameter invalidates the model so the new size
' takes effect, and OnUpdateModel builds the mesh, material and rotation from the current values.
' The opacity hook hides the track unless the fill opacity is effectively 1.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Imports Petzold.Media3D

Imports Zenletix.SpikemarkCore


Public Class CircularTrackModel
    Inherits ModelBase

    Public Shared DiameterProperty As DependencyProperty = _
            DependencyProperty.Register("Diameter", _
            GetType(Double), _
            GetType(CircularTrackModel), _
            New PropertyMetadata(1.0, AddressOf OnDiameterChanged))

    Public Sub New()
        Fill = New SolidColorBrush(Colors.CornflowerBlue)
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
        Dim m As CircularTrackModel = d
        m.InvalidateModel()
    End Sub

    Protected Overrides Sub OnFillOpacityChanged(ByVal oldOpacity As Double, ByVal newOpacity As Double)
        ' The track is visible only when opacity is within 0.001 of 1, so 0.9995 stays visible
        ' while 0.5 or 0 hides it. The base hook is not called here.
        If Doubles.AreEqual(newOpacity, 1, 0.001) Then
            Visibility = Visibility.Visible
        Else
            ' In this case, to test to see if opacity modes are working, we set the visibility to hidden
            ' when the opacity hits zero as well as 0.5.
            Visibility = Visibility.Hidden
        End If
    End Sub

    Protected Overrides Sub OnUpdateModel()

        MyBase.OnUpdateModel()

        ' The default Diameter of 1 gives a ring radius of 0.5.
        Dim radius As Double = Me.Diameter / 2
        Dim tm As New TorusMesh
        tm.TubeRadius = 0.125
        tm.Radius = radius
        Dim gm3d As New GeometryModel3D
        gm3d.Geometry = tm.Geometry
        gm3d.Material = New DiffuseMaterial(Fill)
        ' This tilts the torus by -90 degrees about the X axis.
        gm3d.Transform = _
            New RotateTransform3D(New AxisAngleRotation3D(New System.Windows.Media.Media3D.Vector3D(1, 0, 0), -90))

        Visual3DModel = gm3d

    End Sub

End Class
