' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' A (truncated) cone standing on its bottom centre.
    ''' </summary>
    Public Class ConeVisual3D
        Inherits BaseModelVisual3D

        Public Property BottomCenterPosition As Point3D

        Public Property BottomRadius As Double

        Public Property TopRadius As Double

        Public Property Height As Double

    End Class
End Namespace
