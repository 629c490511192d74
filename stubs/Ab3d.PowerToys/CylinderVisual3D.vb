' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' A cylinder standing on its bottom centre, with a number of side segments.
    ''' </summary>
    Public Class CylinderVisual3D
        Inherits BaseModelVisual3D

        Public Property BottomCenterPosition As Point3D

        Public Property TopCenterPosition As Point3D

        Public Property Radius As Double

        Public Property Height As Double

        Public Property Segments As Integer

        Public Property IsSmooth As Boolean = True

    End Class
End Namespace
