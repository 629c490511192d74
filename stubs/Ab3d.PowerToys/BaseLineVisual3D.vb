' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media

Namespace Ab3d.Visuals
    ''' <summary>
    ''' Base of the line shapes: colour and thickness of the lines.
    ''' </summary>
    Public MustInherit Class BaseLineVisual3D
        Inherits BaseVisual3D

        Public Property LineColor As Color

        Public Property LineThickness As Double

    End Class
End Namespace
