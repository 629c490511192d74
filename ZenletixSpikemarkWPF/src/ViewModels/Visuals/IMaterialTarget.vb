' Receives a color, brush or material for a whole model, or for single faces where supported.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Namespace ViewModels.Visuals

	Public Interface IMaterialTarget

		ReadOnly Property SupportsFaceMaterials As Boolean

        ReadOnly Property FaceMaterialsPresent As Boolean

        Sub UpdateColor(color As Color)
        Sub UpdateColor(color As SolidColorBrush)
		Sub UpdateMaterial(material As Material)
		''' <summary>
		''' The material is optional, so a call may pass only the face.
		''' </summary>
		Sub UpdateFaceMaterial(faceIndex As ModelFaceType, Optional material As Material = Nothing)

	End Interface

End Namespace
