' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' The edges of a box, drawn as lines.
    ''' </summary>
    Public Class WireBoxVisual3D
        Inherits BaseLineVisual3D

        Public Property CenterPosition As Point3D

        Public Property Size As Size3D

    End Class
End Namespace
