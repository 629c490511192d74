' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' A circular arc of lines from StartAngle to EndAngle.
    ''' </summary>
    Public Class LineArcVisual3D
        Inherits BaseLineVisual3D

        Public Property Radius As Double

        Public Property StartAngle As Double

        Public Property EndAngle As Double

        Public Property CircleNormal As Vector3D

        Public Property ZeroAngleDirection As Vector3D

    End Class
End Namespace
