' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' A tube (ring) standing on its bottom centre, optionally cut to an angle range.
    ''' </summary>
    Public Class TubeVisual3D
        Inherits BaseModelVisual3D

        Public Property BottomCenterPosition As Point3D

        Public Property InnerRadius As Double

        Public Property OuterRadius As Double

        Public Property Height As Double

        Public Property Segments As Integer

        Public Property StartAngle As Double

        Public Property EndAngle As Double

    End Class
End Namespace
