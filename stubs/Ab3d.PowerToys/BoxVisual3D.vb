' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.Visuals
    ''' <summary>
    ''' A box given by its centre and size (or its length, width and height, as the XAML sets them).
    ''' </summary>
    Public Class BoxVisual3D
        Inherits BaseModelVisual3D

        Public Property CenterPosition As Point3D

        Public Property Size As Size3D

        Public Property Length As Double

        Public Property Width As Double

        Public Property Height As Double

    End Class
End Namespace
