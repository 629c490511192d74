' Draws a single wireframe box outline whose size, colour and transform can be changed at run
' time. It keeps its own copy of the box size so single dimensions can be changed one at a time. A
' frozen flag blocks size and colour changes but not visibility or transform changes.
Imports System
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Ab3d.Visuals
Imports Zenletix.SpikemarkWPF.ViewModels.Visuals

Public Class BoundingBoxOutline
    Implements IOutline

    ''' <summary>
    ''' Local copy of the box size; Size3D is a value type, so every change must be written back to
    ''' the visual's Size.
    ''' </summary>
    Dim _size As Size3D
    Dim _isFrozen As Boolean
    Dim _outline As WireBoxVisual3D
    Public ReadOnly Property Visual As ModelVisual3D Implements IOutline.Visual
        Get
            Return _outline
        End Get
    End Property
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
    ''' A Nothing baseTransform leaves the visual's default transform in place; thickness is the
    ''' line width.
    ''' </summary>
    Public Sub New(size As Size3D, Optional baseTransform As Transform3D = Nothing, Optional thickness As Integer = 3)
        _isFrozen = False
        _size = size

        _outline = New WireBoxVisual3D() With {
            .CenterPosition = New Point3D(0, 0, 0),
            .Size = size,
            .LineThickness = thickness,
            .LineColor = Colors.Orange
        }

        ' Negative depth bias draws the lines slightly in front of surfaces they lie on.
        Ab3d.DirectX.Extensions.SetDXAttribute(_outline, Ab3d.DirectX.DXAttributeType.LineDepthBias, -0.01)

        If baseTransform IsNot Nothing Then
            _outline.Transform = baseTransform
        End If
    End Sub

    Public Sub ShowOutline() Implements IOutline.ShowOutline
        _outline.IsVisible = True
    End Sub

    Public Sub HideOutline() Implements IOutline.HideOutline
        _outline.IsVisible = False
    End Sub

    ''' <summary>
    ''' Freezing blocks SetSize, SetHeight, SetWidth, SetLength and both UpdateColor overloads;
    ''' Show, Hide and UpdateTransform still work.
    ''' </summary>
    Public Sub Freeze() Implements IOutline.Freeze
        _isFrozen = True
    End Sub

    Public Sub Unfreeze() Implements IOutline.Unfreeze
        _isFrozen = False
    End Sub

    Public Sub UpdateTransform(newTransform As Transform3D) Implements IOutline.UpdateTransform
        _outline.Transform = newTransform
    End Sub

    Public Sub SetSize(newSize As Size3D) Implements IOutline.SetSize
        If Not _isFrozen Then
            _size = newSize
            _outline.Size = _size
        End If
    End Sub
    ''' <summary>
    ''' Height is the Y component; for example, size (2, 3, 4) with SetHeight(5) becomes (2, 5, 4)
    ''' and is reassigned to the box.
    ''' </summary>
    Public Sub SetHeight(height As Double) Implements IOutline.SetHeight
        If Not _isFrozen Then
            _size.Y = height
            _outline.Size = _size
        End If
    End Sub

    ''' <summary>
    ''' Width is the X component of the size.
    ''' </summary>
    Public Sub SetWidth(width As Double) Implements IOutline.SetWidth
        If Not _isFrozen Then
            _size.X = width
            _outline.Size = _size
        End If
    End Sub

    ''' <summary>
    ''' Length is the Z component of the size.
    ''' </summary>
    Public Sub SetLength(length As Double) Implements IOutline.SetLength
        If Not _isFrozen Then
            _size.Z = length
            _outline.Size = _size
        End If
    End Sub

    Public Sub UpdateColor(color As Color) Implements IOutline.UpdateColor
        If Not _isFrozen Then
            _outline.LineColor = color
        End If
    End Sub

    Public Sub UpdateColor(color As SolidColorBrush) Implements IOutline.UpdateColor
        If Not _isFrozen Then
            _outline.LineColor = color.Color
        End If
    End Sub

    Public Sub UpdateMaterial(material As Material) Implements IOutline.UpdateMaterial
    End Sub

    Public Sub UpdateFaceMaterial(faceIndex As ModelFaceType, Optional material As Material = Nothing) Implements IOutline.UpdateFaceMaterial
    End Sub

End Class
