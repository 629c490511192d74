' Plain stand-in for the Ab3d.DXEngine 3D renderer (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Windows.Media.Media3D

Namespace Ab3d.DirectX.Models
    ''' <summary>
    ''' The scene node made for a WPF GeometryModel3D.
    ''' </summary>
    Public Class WpfGeometryModel3DNode
        Inherits SceneNode

        Public Property GeometryModel3D As GeometryModel3D

    End Class
End Namespace
