' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' A sphere given by its centre and radius.
    ''' </summary>
    Public Class SphereVisual3D
        Inherits BaseModelVisual3D

        Public Property CenterPosition As Point3D

        Public Property Radius As Double

    End Class
End Namespace
