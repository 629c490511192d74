' Extends a renderable, colorable scenery model with a separate front marker, visibility switches
' for the scenery, the marker and plain or bolded outlines, outlines added under a name, and a
' side count.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Zenletix.SpikemarkWPF.ViewModels.Visuals

''' <summary>
''' Represents scenery that supports outlines, and has a front marker.
''' </summary>
Public Interface ISceneryVisual
       Inherits IRenderable, IMaterialTarget

	ReadOnly Property FrontMarker As ModelVisual3D

	ReadOnly Property Scenery As ModelVisual3D

       Sub UpdateFrontMarkerColor(color As Color)
       Sub SetSceneryVisibility(isVisible As Boolean)
	Sub SetFrontMarkerVisibility(isVisible As Boolean)
       Sub SetOutlineVisibility(isVisible As Boolean)
       Sub SetBoldedOutlineVisibility(isVisible As Boolean)
       ''' <summary>
       ''' ByRef lets an implementer swap in a different outline object for the caller.
       ''' </summary>
       Sub AddOutline(ByRef outline As IOutline, identifier As String)
       Sub SetScenerySides(sides As Integer)

End Interface
