' Describes material files for model faces: which faces are supported or have materials, each
' face's file name, and file name checks, with MaterialChanged naming the face.
Namespace ViewModels.Visuals

    Public Interface IMaterialData

		Event MaterialChanged(sender As Object, e As ModelFaceType)

		ReadOnly Property SupportedModelFaceTypes As List(Of ModelFaceType)

		ReadOnly Property HasMaterialFaces As Boolean

		Function GetMaterialFileName(faceIndex As ModelFaceType) As String

		Function GetMaterialModelFaces() As List(Of ModelFaceType)

		Function IsValidFileName(fileName As String) As Boolean

	End Interface

End Namespace
