' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' Base of the stand-in visuals: a ModelVisual3D that can be hidden.
    ''' </summary>
    Public MustInherit Class BaseVisual3D
        Inherits ModelVisual3D

        Public Property IsVisible As Boolean = True

    End Class
End Namespace
