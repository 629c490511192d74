' Plain stand-in for the WPF part of the Ab3d.DXEngine 3D renderer (Ab3d.DXEngine.Wpf, not available
' here): just enough for the WPF part to compile; it renders nothing.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Media

Namespace Ab3d.DirectX.Controls
    ''' <summary>
    ''' A WPF element the renderer would draw into. It draws nothing, so DXSceneInitialized is never
    ''' raised and no child view is ever attached.
    ''' </summary>
    Public Class DXView
        Inherits FrameworkElement
        Implements IDisposable

        ''' <summary>
        ''' How the rendered image is shown in WPF.
        ''' </summary>
        Public Enum PresentationTypes
            DirectXImage
            DirectXOverlay
        End Enum

        Public Event DXSceneInitialized As EventHandler

        Public Property PresentationType As PresentationTypes

        Public Property BackgroundColor As Color

        Public Property IsTransparencySortingEnabled As Boolean

        Public ReadOnly Property ChildDXViews As New List(Of DXView)

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class
End Namespace
