' Plain stand-in for the WPF part of the Ab3d.DXEngine 3D renderer (Ab3d.DXEngine.Wpf, not available
' here): just enough for the WPF part to compile; it renders nothing.
Imports System.Windows.Media.Media3D
Imports Ab3d.DirectX.Controls

Namespace Ab3d.DirectX.Utilities
    ''' <summary>
    ''' Would raise the mouse events of the registered event sources for the view; the stand-in
    ''' renders nothing, so it raises none and keeps no registrations.
    ''' </summary>
    Public Class DXEventManager3D

        Public Property IsEnabled As Boolean = True

        Public Sub New(dxViewportView As DXViewportView)
        End Sub

        Public Sub RegisterEventSource3D(eventSource As BaseEventSource3D)
        End Sub

        Public Sub RemoveEventSource3D(eventSource As BaseEventSource3D)
        End Sub

        Public Sub ResetEventSources3D()
        End Sub

        Public Sub RegisterExcludedVisual3D(visual As Visual3D)
        End Sub

        Public Sub RemoveExcludedVisual3D(visual As Visual3D)
        End Sub

    End Class
End Namespace
