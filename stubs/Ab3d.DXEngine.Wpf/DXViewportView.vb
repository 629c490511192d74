' Plain stand-in for the WPF part of the Ab3d.DXEngine 3D renderer (Ab3d.DXEngine.Wpf, not available
' here): just enough for the WPF part to compile; it renders nothing.
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace Ab3d.DirectX.Controls
    ''' <summary>
    ''' A view that would render the WPF Viewport3D it holds with DirectX.
    ''' </summary>
    <ContentProperty("Viewport3D")>
    Public Class DXViewportView
        Inherits DXView

        Public Property Viewport3D As Viewport3D

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A view that shares the scene of masterDXViewportView and shows it in viewport3D.
        ''' </summary>
        Public Sub New(masterDXViewportView As DXViewportView, viewport3D As Viewport3D, useMasterScene As Boolean)
            Me.Viewport3D = viewport3D
        End Sub

    End Class
End Namespace
