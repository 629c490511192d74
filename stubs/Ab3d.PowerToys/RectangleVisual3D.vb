' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Namespace Ab3d.Visuals
    ''' <summary>
    ''' A flat rectangle.
    ''' </summary>
    Public Class RectangleVisual3D
        Inherits BaseModelVisual3D

    End Class
End Namespace
