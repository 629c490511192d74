' Plain stand-in for the Ab3d.DXEngine 3D renderer (not available here): just enough for the WPF
' part to compile; it renders nothing.
Namespace Ab3d.DirectX
    ''' <summary>
    ''' What a mouse ray hit: the scene node under the mouse.
    ''' </summary>
    Public Class DXHitTestResult

        Public Property HitSceneNode As SceneNode

    End Class
End Namespace
