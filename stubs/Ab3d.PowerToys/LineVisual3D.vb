' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D
Imports Ab3d.Common.Models

Namespace Ab3d.Visuals
    ''' <summary>
    ''' A straight line from StartPosition to EndPosition.
    ''' </summary>
    Public Class LineVisual3D
        Inherits BaseLineVisual3D

        Public Property StartPosition As Point3D

        Public Property EndPosition As Point3D

        Public Property EndLineCap As LineCap

    End Class
End Namespace
