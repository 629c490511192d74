' Plain stand-in for the Ab3d.DXEngine 3D renderer (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports Ab3d.DirectX.Materials

Namespace Ab3d.DirectX
    ''' <summary>
    ''' The scene node of a line visual.
    ''' </summary>
    Public Class ScreenSpaceLineNode
        Inherits SceneNode

        Public Property LineMaterial As LineMaterial

        Public Property CustomRenderingQueue As RenderingQueue

    End Class
End Namespace
