' Draws an orange wireframe box over a target 3D visual using two unit boxes, a "hidden" one and a
' "front" one, grouped under one container returned as the outline's visual. Both boxes take the
' target's transform object at construction, so their size and placement come from that transform
' and not from the box geometry. When the DirectX scene node for the hidden box is created, a
' callback swaps in a shared line material and, if one was given, an overlay rendering queue. The
' line materials are static and built from the first style only, so every instance shares them.
' Both boxes start hidden until ShowOutline runs.
Imports System
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Ab3d.DirectX
Imports Ab3d.DirectX.Materials
Imports Ab3d.Visuals
Imports Zenletix.SpikemarkWPF.ViewModels.Visuals

''' <summary>
''' Outline whose hidden-box line node can be moved to an overlay rendering queue so it is drawn on
''' top of other scene content.
''' </summary>
Public Class AlwaysVisibleBoundingBoxOutline
    Implements IOutline

    Private _hiddenOutlineBox As WireBoxVisual3D
    Private _frontOutlineBox As WireBoxVisual3D

    ''' <summary>
    ''' Static: created once by the first constructor call and reused by every later instance.
    ''' </summary>
    Private Shared _dxLineMaterial As LineMaterial
    Private Shared _hiddenLineMaterial As LineMaterial
    Private _overlayRenderingQueue As RenderingQueue
    Private _hiddenOutlineBoxSceneNode As ScreenSpaceLineNode

    ''' <summary>
    ''' Default colours and thicknesses for both boxes; InitializeLineMaterials reads the same
    ''' values, so the WPF line settings and the DirectX materials agree.
    ''' </summary>
    Private Shared DefaultOutlineStyle As OutlineStyle = New OutlineStyle() With {
        .HiddenThickness = 3,
        .HiddenColor = Colors.Orange,
        .FrontColor = Colors.Orange,
        .FrontThickness = 3
        }

    ''' <summary>
    ''' The overlay queue may be Nothing, in which case the hidden box keeps its default rendering
    ''' queue.
    ''' </summary>
    Public Sub New(target As ModelVisual3D, overlayRenderingQueue As RenderingQueue)
        _hiddenOutlineBox = New WireBoxVisual3D() With {
            .CenterPosition = New Point3D(0, 0, 0),
            .Size = New Size3D(1, 1, 1),
            .LineColor = DefaultOutlineStyle.HiddenColor,
            .LineThickness = DefaultOutlineStyle.HiddenThickness
            }
        _frontOutlineBox = New WireBoxVisual3D() With {
            .CenterPosition = New Point3D(0, 0, 0),
            .Size = New Size3D(1, 1, 1),
            .LineColor = DefaultOutlineStyle.FrontColor,
            .LineThickness = DefaultOutlineStyle.FrontThickness
            }

        InitializeLineMaterials(DefaultOutlineStyle)

        Me.TargetVisual = target
        _overlayRenderingQueue = overlayRenderingQueue
        ' The transform object is shared with the target rather than copied, and it is assigned
        ' once here.
        _hiddenOutlineBox.Transform = target.Transform
        _frontOutlineBox.Transform = target.Transform

        ' A small negative depth bias, plus a distance-scaled bias factor, lets lines that lie on
        ' the target's faces draw in front of those faces.
        Ab3d.DirectX.Extensions.SetDXAttribute(_hiddenOutlineBox, DXAttributeType.LineDepthBias, -0.01)
        Ab3d.DirectX.Extensions.SetDXAttribute(_frontOutlineBox, DXAttributeType.LineDepthBias, -0.01)
        Ab3d.DirectX.Extensions.SetDXAttribute(_hiddenOutlineBox, DXAttributeType.LineDynamicDepthBiasFactor, 0.02)
        Ab3d.DirectX.Extensions.SetDXAttribute(_frontOutlineBox, DXAttributeType.LineDynamicDepthBiasFactor, 0.02)
        ' The hidden box gets no line material until its DirectX scene node exists, so the swap is
        ' deferred to this callback.
        Ab3d.DirectX.Extensions.SetDXAttribute(_hiddenOutlineBox, DXAttributeType.SceneNodeCreatedAction, New Action(Of SceneNode)(AddressOf AddHiddenOutlineSceneNode))

        _outlines = New ModelVisual3D()
        _outlines.Children.Add(_hiddenOutlineBox)
        _outlines.Children.Add(_frontOutlineBox)

        ' Both boxes begin invisible; callers must call ShowOutline to display the outline.
        HideFrontOutline()
        HideHiddenOutline()
    End Sub

    Private _targetVisual As ModelVisual3D
    Public Property TargetVisual As ModelVisual3D
        Get
            Return _targetVisual
        End Get
        Set(value As ModelVisual3D)
            _targetVisual = value
        End Set
    End Property

    ''' <summary>
    ''' Container holding both boxes; adding this one visual to a scene adds the whole outline.
    ''' </summary>
    Dim _outlines As ModelVisual3D
    Public ReadOnly Property Visual As ModelVisual3D Implements IOutline.Visual
        Get
            Return _outlines
        End Get
    End Property

    ''' <summary>
    ''' Reports no per-face material support, so callers should not rely on face materials for this
    ''' outline.
    ''' </summary>
    Public ReadOnly Property SupportsFaceMaterials As Boolean Implements IOutline.SupportsFaceMaterials
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property FaceMaterialsPresent As Boolean Implements IOutline.FaceMaterialsPresent
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each material is built only while its shared field is Nothing, so a style passed by a later
    ''' instance has no effect on the materials.
    ''' </summary>
    Private Sub InitializeLineMaterials(style As OutlineStyle)
        If _dxLineMaterial Is Nothing Then
            _dxLineMaterial = New LineMaterial() With {
                .LineColor = style.FrontColor.ToColor4(),
                .LineThickness = style.FrontThickness,
                .LinePattern = &H1111
                }
        End If

        If _hiddenLineMaterial Is Nothing Then
            _hiddenLineMaterial = New LineMaterial() With {
                .LineColor = style.HiddenColor.ToColor4(),
                .LineThickness = style.HiddenThickness,
                .DepthBias = 0.1F
                }
        End If
    End Sub

    ''' <summary>
    ''' The created node can be the line node itself or a wrapper with exactly one child line node;
    ''' any other shape is ignored and the hidden box keeps its default material.
    ''' </summary>
    Private Sub AddHiddenOutlineSceneNode(sceneNode As SceneNode)
        _hiddenOutlineBoxSceneNode = TryCast(sceneNode, ScreenSpaceLineNode)

        If _hiddenOutlineBoxSceneNode Is Nothing Then
            If Not (sceneNode IsNot Nothing AndAlso sceneNode.ChildNodesCount = 1) Then
                Return
            End If
            _hiddenOutlineBoxSceneNode = DirectCast(sceneNode.ChildNodes(0), ScreenSpaceLineNode)
        End If

        _hiddenOutlineBoxSceneNode.LineMaterial = _hiddenLineMaterial

        ' The change must be flagged, otherwise the renderer keeps using the material it cached
        ' for the node.
        _hiddenOutlineBoxSceneNode.NotifySceneNodeChange(SceneNode.SceneNodeDirtyFlags.SubClassSpecific) ' Indicating that the LineMaterial was changed

        ' Set RenderingQueue so that the object will be rendered on top
        If _overlayRenderingQueue IsNot Nothing Then
            _hiddenOutlineBoxSceneNode.CustomRenderingQueue = _overlayRenderingQueue
            _hiddenOutlineBoxSceneNode.NotifySceneNodeChange(SceneNode.SceneNodeDirtyFlags.RenderingQueueChanged) ' Indicating that the CustomRenderingQueue was changed
        End If
    End Sub

    Public Sub ShowOutline() Implements IOutline.ShowOutline
        ShowHiddenOutline()
        ShowFrontOutline()
    End Sub

    Public Sub HideOutline() Implements IOutline.HideOutline
        HideHiddenOutline()
        HideFrontOutline()
    End Sub

    Protected Sub ShowHiddenOutline()
    End Sub

    Protected Sub HideHiddenOutline()
        _hiddenOutlineBox.IsVisible = False
    End Sub

    Protected Sub ShowFrontOutline()
        _frontOutlineBox.IsVisible = True
    End Sub

    Protected Sub HideFrontOutline()
        _frontOutlineBox.IsVisible = False
    End Sub

    Public Sub Freeze() Implements IOutline.Freeze
    End Sub

    Public Sub UpdateTransform(newTransform As Transform3D) Implements IOutline.UpdateTransform
    End Sub

    Public Sub SetHeight(height As Double) Implements IOutline.SetHeight
    End Sub

    Public Sub SetWidth(width As Double) Implements IOutline.SetWidth
    End Sub

    Public Sub SetLength(length As Double) Implements IOutline.SetLength
    End Sub

    Public Sub Unfreeze() Implements IOutline.Unfreeze
    End Sub

    Public Sub SetSize(newSize As Size3D) Implements IOutline.SetSize
    End Sub

    Public Sub UpdateColor(color As Color) Implements IOutline.UpdateColor
    End Sub

    Public Sub UpdateColor(color As SolidColorBrush) Implements IOutline.UpdateColor
    End Sub

    Public Sub UpdateMaterial(material As Material) Implements IOutline.UpdateMaterial
    End Sub

    Public Sub UpdateFaceMaterial(faceIndex As ModelFaceType, Optional material As Material = Nothing) Implements IOutline.UpdateFaceMaterial
    End Sub
End Class
