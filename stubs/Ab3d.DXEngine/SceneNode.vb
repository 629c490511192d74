' Plain stand-in for the Ab3d.DXEngine 3D renderer (not available here): just enough for the WPF
' part to compile; it renders nothing.
Imports System.Collections.Generic
Imports System.Windows.Media.Media3D

Namespace Ab3d.DirectX
    ''' <summary>
    ''' A node of the renderer's scene. Nothing is rendered here, so no node is ever created by the
    ''' renderer and none leads back to a WPF visual.
    ''' </summary>
    Public Class SceneNode

        ''' <summary>
        ''' What changed on a node, for NotifySceneNodeChange.
        ''' </summary>
        <Flags>
        Public Enum SceneNodeDirtyFlags
            RenderingQueueChanged = 1
            SubClassSpecific = 2
        End Enum

        Public ReadOnly Property ChildNodes As New List(Of SceneNode)

        Public ReadOnly Property ChildNodesCount As Integer
            Get
                Return ChildNodes.Count
            End Get
        End Property

        Public Sub NotifySceneNodeChange(changes As SceneNodeDirtyFlags)
        End Sub

        Public Function GetVisual3D(searchParentNodes As Boolean) As Visual3D
            Return Nothing
        End Function

    End Class
End Namespace
