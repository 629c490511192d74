' Plain stand-in for the WPF part of the Ab3d.DXEngine 3D renderer (Ab3d.DXEngine.Wpf, not available
' here): just enough for the WPF part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.DirectX.Utilities
    ''' <summary>
    ''' An event source for one Model3D.
    ''' </summary>
    Public Class ModelEventSource3D
        Inherits BaseEventSource3D

        Public Sub New(targetModel3D As Model3D)
        End Sub

    End Class
End Namespace
