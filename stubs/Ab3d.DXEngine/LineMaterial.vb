' Plain stand-in for the Ab3d.DXEngine 3D renderer (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports SharpDX

Namespace Ab3d.DirectX.Materials
    ''' <summary>
    ''' How the renderer draws lines.
    ''' </summary>
    Public Class LineMaterial

        Public Property LineColor As Color4

        Public Property LineThickness As Single

        Public Property LinePattern As Integer

        Public Property DepthBias As Single

    End Class
End Namespace
