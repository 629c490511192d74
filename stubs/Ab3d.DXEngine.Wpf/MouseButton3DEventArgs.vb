' Plain stand-in for the WPF part of the Ab3d.DXEngine 3D renderer (Ab3d.DXEngine.Wpf, not available
' here): just enough for the WPF part to compile; it renders nothing.
Namespace Ab3d.DirectX.Common.EventManager3D
    Public Delegate Sub MouseButton3DEventHandler(sender As Object, e As MouseButton3DEventArgs)

    ''' <summary>
    ''' A mouse button event on an event source.
    ''' </summary>
    Public Class MouseButton3DEventArgs
        Inherits Mouse3DEventArgs

    End Class
End Namespace
