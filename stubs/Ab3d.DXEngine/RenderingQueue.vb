' Plain stand-in for the Ab3d.DXEngine 3D renderer (not available here): just enough for the WPF
' part to compile; it renders nothing.
Namespace Ab3d.DirectX
    ''' <summary>
    ''' A group of objects the renderer draws together.
    ''' </summary>
    Public Class RenderingQueue

    End Class
End Namespace
