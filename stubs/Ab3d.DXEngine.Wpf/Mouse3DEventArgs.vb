' Plain stand-in for the WPF part of the Ab3d.DXEngine 3D renderer (Ab3d.DXEngine.Wpf, not available
' here): just enough for the WPF part to compile; it renders nothing.
Imports Ab3d.DirectX.Utilities

Namespace Ab3d.DirectX.Common.EventManager3D
    Public Delegate Sub Mouse3DEventHandler(sender As Object, e As Mouse3DEventArgs)

    ''' <summary>
    ''' A mouse event on an event source: what was hit, and which source.
    ''' </summary>
    Public Class Mouse3DEventArgs
        Inherits EventArgs

        Public Property RayHitResult As DXHitTestResult

        Public Property HitEventSource3D As BaseEventSource3D

    End Class
End Namespace
