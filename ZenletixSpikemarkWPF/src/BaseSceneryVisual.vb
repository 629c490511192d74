Imports Ab3d.Visuals
Imports System.Windows.Media.Media3D
Imports Ab3d.Common
Imports System.Windows.Threading
Imports System.Windows
Imports Ab3d.Common.Models
Imports Ab3d.DirectX
Imports Zenletix.SpikemarkWPF.ViewModels.Visuals
Imports System.Windows.Media

''' <summary>
''' Base for box- and cylinder-shaped scenery. Visual holds the outline, the front marker and
''' the subclass's scenery model, and _transformGroup places all of them together.
''' </summary>
Public MustInherit Class BaseSceneryVisual
    Implements ISceneryVisual

    Public MustOverride ReadOnly Property Scenery As System.Windows.Media.Media3D.ModelVisual3D Implements ISceneryVisual.Scenery

    Public ReadOnly Property Visual As New ModelVisual3D Implements ISceneryVisual.Visual

    ''' <summary>
    ''' Optional marker on the front of the model.
    ''' </summary>
    Protected _frontMarkerTransformGroup As Transform3DGroup
    Protected _frontMarkerScaleTransform As ScaleTransform3D
    Protected _frontMarkerOffsetTransform As TranslateTransform3D
    Protected _frontMarker As LineVisual3D
    Public Overridable ReadOnly Property FrontMarker As ModelVisual3D Implements ISceneryVisual.FrontMarker
        Get
            Return _frontMarker
        End Get
    End Property

    ''' <summary>
    ''' Real-time offset to base the scenery on the track.
    ''' </summary>
    Protected _offsetTransform As TranslateTransform3D

    ''' <summary>
    ''' The outline for this Visual3D
    ''' </summary>
    Protected _outline As IOutline
    Protected _boldedOutline As IOutline

    ''' <summary>
    ''' Allows for transforms such as rotation when updated
    ''' </summary>
    Protected _transformGroup As Transform3DGroup

    ''' <summary>
    ''' To allow for scaling of the visual3D and the distribution of its size.
    ''' </summary>
    Protected _scaleTransform As ScaleTransform3D

    ''' <summary>
    ''' Represents the size of the visual3D.
    ''' </summary>
    Protected _size As Size3D

    ''' <summary>
    ''' Provides a multiplier for size dimensions at the time of instantination only - this is intended to be used for setting the current size of the visual at generation time for dyanmic scaling.<br></br>
    ''' Usage of this for anything else may result in unexpected scaling when SetSize, SetHeight, SetWidth, SetLength, or SetSizeAsMultiplierOfInitialSize are invoked.
    ''' </summary>
    Protected _sizeMultiplier As Double

    ''' <summary>
    ''' Initializes the BaseSceneryVisual using the basetransform with a custom size
    ''' </summary>
    ''' <param name="sceneryDims"></param>
    ''' <param name="baseTransform">The transformation applied to the visual, typically in matrix form <c>u,v,w</c></param>
    Sub New(sceneryDims As Size3D, baseTransform As Transform3D, Optional sizeMultiplier As Double = 1.0)
        ' The placement group exists before anything else is built. When baseTransform is
        ' Nothing the group stays empty, which leaves the visual unmoved.
        _transformGroup = New Transform3DGroup()
        If baseTransform IsNot Nothing Then
            _transformGroup.Children.Add(baseTransform)
        End If
        Visual.Transform = _transformGroup

        ' This must be set before SetSize below, because every size setter multiplies by it.
        ' For example, a multiplier of 2 with a width of 3 stores 6 in _size.X.
        _sizeMultiplier = sizeMultiplier

        ' _size and both transforms must exist before SetSize writes into them. Subclasses add
        ' this same _scaleTransform instance to their own groups after MyBase.New, so they
        ' pick up the size already set here.
        _size = New Size3D(1, 1, 1)
        _scaleTransform = New ScaleTransform3D(1, 1, 1)
        _offsetTransform = New TranslateTransform3D(0, 0, 0)

        '' model outline
        _outline = New BoundingBoxOutline(sceneryDims, Nothing, 3)
        ' The outline is given the same offset transform instance that SetHeight later
        ' changes.
        _outline.UpdateTransform(_offsetTransform)
        ' Both outlines start hidden and frozen, and stay that way until their visibility
        ' setter is called with True.
        _outline.HideOutline()
        _outline.Freeze()
        _boldedOutline = New BoundingBoxOutline(sceneryDims, Nothing, 3)
        _boldedOutline.UpdateTransform(_offsetTransform)
        _boldedOutline.HideOutline()
        _boldedOutline.Freeze()

        ' This must run before SetSize, because SetWidth and SetHeight write into the marker's
        ' scale and offset transforms. An override has to create both of them.
        InitializeFrontMarker()
        ' Overridable setters run here before the subclass constructor body has run. In VB,
        ' the subclass's field initialisers have not run yet either, so a subclass must not
        ' rely on them inside these overrides.
        SetSize(sceneryDims)
        SetFrontMarkerVisibility(True)

        Visual.Children.Add(_outline.Visual)
        Visual.Children.Add(_boldedOutline.Visual)
    End Sub

    ''' <summary>
    ''' Initializes the marker transform group and the front marker itself.
    ''' </summary>
    Protected Overridable Sub InitializeFrontMarker()

        _frontMarkerTransformGroup = New Transform3DGroup()
        _frontMarkerScaleTransform = New ScaleTransform3D(New Vector3D(1.0, 1.0, 1.0))
        _frontMarkerOffsetTransform = New TranslateTransform3D(0, 0, 0)

        ' Scale is applied before offset, so the offset is not scaled. The arrow runs along X
        ' from 0 to 1 at y 0.1. With width 4 and height 3 it reaches from x 0 to x 2 (the
        ' half-width face) at y 3.1, just above the top.
        _frontMarkerTransformGroup.Children.Add(_frontMarkerScaleTransform)
        _frontMarkerTransformGroup.Children.Add(_frontMarkerOffsetTransform)

        _frontMarker = New LineVisual3D() With {
            .StartPosition = New Point3D(0, 0.1, 0),
            .EndPosition = New Point3D(1, 0.1, 0),
            .EndLineCap = LineCap.ArrowAnchor,
            .LineColor = Colors.DarkOrange,
            .LineThickness = 2,
            .Transform = _frontMarkerTransformGroup
        }
        ' The depth bias lets the line show through the top face it lies on instead of being
        ' hidden by it.
        _frontMarker.SetDXAttribute(DXAttributeType.LineDepthBias, 0.1)

        Visual.Children.Add(_frontMarker)

    End Sub

    Public Sub SetFrontMarkerVisibility(isVisible As Boolean) Implements ISceneryVisual.SetFrontMarkerVisibility
        _frontMarker.IsVisible = isVisible
    End Sub

    ''' <summary>
    ''' Update the <see cref="BaseSceneryVisual"/> with a new outline visibility
    ''' </summary>
    ''' <param name="isVisible"></param>
    Public Overridable Sub SetOutlineVisibility(isVisible As Boolean) Implements ISceneryVisual.SetOutlineVisibility
        ' On every show the outline is resized from _size, and it is frozen again whenever it
        ' is hidden.
        If isVisible Then
            _outline.Unfreeze()
            _outline.SetSize(_size)
            _outline.ShowOutline()
        Else
            _outline.Freeze()
            _outline.HideOutline()
        End If
    End Sub

    ''' <summary>
    ''' The size setters never resize _boldedOutline, so its size comes only from _size at the
    ''' moment it is shown.
    ''' </summary>
    Public Overridable Sub SetBoldedOutlineVisibility(isVisible As Boolean) Implements ISceneryVisual.SetBoldedOutlineVisibility
        If isVisible Then
            _boldedOutline.Unfreeze()
            _boldedOutline.SetSize(_size)
            _boldedOutline.ShowOutline()
        Else
            _boldedOutline.Freeze()
            _boldedOutline.HideOutline()
        End If
    End Sub

    ''' <summary>
    ''' Adds an outline to display behind the 3DVisual for enhanced selectability
    ''' </summary>
    Public Overridable Sub AddOutline(ByRef outline As IOutline, identifier As String) Implements ISceneryVisual.AddOutline
        ' A Nothing outline is ignored. Each call adds another child to Visual, and nothing
        ' here removes it.
        If outline IsNot Nothing Then
            outline.UpdateTransform(_offsetTransform)
            outline.SetSize(_size)
            outline.ShowOutline()
            Visual.Children.Add(outline.Visual)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the previous transformation that exists on our visual3D container with the provided one.
    ''' </summary>
    ''' <param name="newTransform">The transformation applied to the visual, typically in matrix form <c>u,v,w</c></param>
    ''' <remarks>
    ''' This is intended to allow for offsets and rotations (such as previous issues with wheels
    ''' rotating incorrectly) to be handled and updated as the scenery moves around.
    '''
    ''' All features that require modifying the scenery after instantiation are expected to go in here.
    ''' Normally this shouldn't matter for static items(Straights/Corners), but for things like Freight
    ''' Wheels, or other moving pieces, this will allow for them to not feel static through undesired
    ''' transformations that are updated when the absolute coordinates of the item change due to its movement.
    ''' </remarks>
    Public Overridable Sub UpdateTransform(newTransform As Transform3D) Implements IRenderable.UpdateTransform
        '' we clear it to ensure we don't end up with the offset stacking as this will rescale/reradiate it incorrectly
        _transformGroup.Children.Clear()
        '' the transformation applied to the visual, typically in matrix form <c>u,v,w</c>
        If newTransform IsNot Nothing Then
            ' When newTransform is Nothing the group is left empty, so the visual sits at the
            ' origin. The constructor's baseTransform is dropped either way.
            _transformGroup.Children.Add(newTransform)
        End If
    End Sub

    ''' <summary>
    ''' Placeholder stub for subclasses that can handle dynamic polygons (sides, faces, etc.) where some visuals support this directly (cylinders supporting segments) and some require an alternative approach (multiple visuals for a hexagonal prism).
    ''' </summary>
    Public Overridable Sub SetScenerySides(sides As Integer) Implements ISceneryVisual.SetScenerySides
        '' no action by default, as most models won't use this
    End Sub

    ''' <summary>
    ''' Specialist method combining all width,height,length sizing for atomic updates
    ''' </summary>
    ''' <param name="newSize">The size that the Visual3D scenery should represent on height,width, and length.</param>
    Public Sub SetSize(newSize As Size3D) Implements IRenderable.SetSize
        ' The order is width, then height, then length, and each value is multiplied by
        ' _sizeMultiplier. Passing _size back in multiplies it again: with a multiplier of 2,
        ' (1,1,1) becomes (2,2,2), and feeding that in again gives (4,4,4).
        SetWidth(newSize.X)
        SetHeight(newSize.Y)
        SetLength(newSize.Z)
    End Sub

    ''' <summary>
    ''' Updates the <see cref="BaseSceneryVisual"/> height to the provided value
    ''' </summary>
    ''' <param name="height">The height that the Visual3D scenery should represent.</param>
    ''' <remarks>
    ''' We scale the visual by its size, and translate to position its center where it belongs.<br></br>
    ''' This will ensure we are offsetting from bottom-center properly.
    ''' </remarks>
    Public Overridable Sub SetHeight(height As Double) Implements IRenderable.SetHeight
        ' Shapes are built around the origin, so raising them by half the height puts their
        ' bottom at y 0. For height 3, the box's span of -1.5 to 1.5 becomes 0 to 3.
        _size.Y = height * _sizeMultiplier
        _scaleTransform.ScaleY = _size.Y
        '' translating to half the height is required so we don't stack from the center of the scaled model
        _offsetTransform.OffsetY = _size.Y / 2
        ' The marker sits at the full height so that it lies on the top face.
        _frontMarkerOffsetTransform.OffsetY = _size.Y
        _outline.SetHeight(_size.Y)
    End Sub

    ''' <summary>
    ''' Updates the <see cref="BaseSceneryVisual"/> width to the provided value
    ''' </summary>
    ''' <param name="width">The new width we update our outline to.</param>
    Public Overridable Sub SetWidth(width As Double) Implements IRenderable.SetWidth
        _size.X = width * _sizeMultiplier
        _scaleTransform.ScaleX = _size.X
        ' The marker runs from the centre to the edge, so it is half the width.
        _frontMarkerScaleTransform.ScaleX = _size.X / 2
        _outline.SetWidth(_size.X)
    End Sub

    ''' <summary>
    ''' Updates the <see cref="BaseSceneryVisual"/> length to the provided value
    ''' </summary>
    ''' <param name="length">The new length we update our outline to.</param>
    Public Overridable Sub SetLength(length As Double) Implements IRenderable.SetLength
        ' Length changes the scale and the outline only. The front marker does not change with
        ' length.
        _size.Z = length * _sizeMultiplier
        _scaleTransform.ScaleZ = _size.Z
        _outline.SetLength(_size.Z)
    End Sub

    Public MustOverride Sub SetSceneryVisibility(isVisible As Boolean) Implements ISceneryVisual.SetSceneryVisibility
    Public MustOverride Sub UpdateColor(color As SolidColorBrush) Implements IMaterialTarget.UpdateColor
    Public MustOverride Sub UpdateMaterial(material As Material) Implements IMaterialTarget.UpdateMaterial

    ''' <summary>
    ''' To set the color from the GUITickerTape, as the XML configuration will define a color
    ''' and this is the easiest way to update it from its loaded value within the models -
    ''' all models will share this base class and will be updated over time.
    ''' </summary>
    Public Overridable Sub UpdateColor(color As Color) Implements IMaterialTarget.UpdateColor
        ' A new brush is made on every call. Subclasses receive it through the SolidColorBrush
        ' overload.
        UpdateColor(New SolidColorBrush(color))
    End Sub

    Public Overridable Sub UpdateFrontMarkerColor(color As Color) Implements ISceneryVisual.UpdateFrontMarkerColor
        _frontMarker.LineColor = color
    End Sub

    ''' <summary>
    ''' This is the application-wide UI dispatcher. Subclasses use it to change geometry on the
    ''' UI thread.
    ''' </summary>
    Public Shared Function GetADispatcher() As Dispatcher
        Return Application.Current.Dispatcher
    End Function

    ''' <summary>
    ''' Defaults to False. Subclasses with per-face materials override this and
    ''' UpdateFaceMaterial.
    ''' </summary>
    Public Overridable ReadOnly Property SupportsFaceMaterials As Boolean Implements IMaterialTarget.SupportsFaceMaterials
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property FaceMaterialsPresent As Boolean Implements IMaterialTarget.FaceMaterialsPresent
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Provides a stub implementation for abstract classes to utilize different materials set by xml for different faces.
    '''
    ''' Primarily implemented for the voussoir, providing center-lit and side lit arch faces, and a box is a secondary
    ''' example - implemented for turnout which uses separate planes for this purpose instead, however other potential
    ''' applications may use this instead.
    '''
    ''' As such, compatibility is generally only with yellow or red default material underlying voussoirs, overriding
    ''' the internal profile of an arch to use lighting that is incoherent for the light source without these materials
    ''' that plug into on-load set materials.
    ''' </summary>
    ''' <param name="faceIndex"></param>
    ''' <param name="material"></param>
    Public Overridable Sub UpdateFaceMaterial(faceIndex As ModelFaceType, Optional material As Material = Nothing) Implements IMaterialTarget.UpdateFaceMaterial
        '' Intentionally left blank:
        '' As this is a stub function, it will be implemented as required in the BaseSceneryVisual subclasses.
        '' This is to allow for fixed face counts with polymorphic methods replaceable by underlying visuals
        '' corresponding to material faces.
    End Sub

End Class
