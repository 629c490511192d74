' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' A flat rectangle given by its centre, size and normal.
    ''' </summary>
    Public Class PlaneVisual3D
        Inherits BaseModelVisual3D

        Public Property Position As Point3D

        Public Property Size As Size

        Public Property Normal As Vector3D

    End Class
End Namespace
