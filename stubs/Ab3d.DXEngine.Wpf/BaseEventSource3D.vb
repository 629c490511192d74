' Plain stand-in for the WPF part of the Ab3d.DXEngine 3D renderer (Ab3d.DXEngine.Wpf, not available
' here): just enough for the WPF part to compile; it renders nothing.
Imports Ab3d.DirectX.Common.EventManager3D

Namespace Ab3d.DirectX.Utilities
    ''' <summary>
    ''' Something in the 3D scene that gets mouse events from a DXEventManager3D.
    ''' </summary>
    Public MustInherit Class BaseEventSource3D

        Public Event MouseEnter As Mouse3DEventHandler

        Public Event MouseLeave As Mouse3DEventHandler

        Public Event MouseClick As MouseButton3DEventHandler

        Public Property Name As String

        Public Property CustomData As Object

    End Class
End Namespace
