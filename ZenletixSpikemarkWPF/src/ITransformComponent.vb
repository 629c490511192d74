' Exposes a Transform3D that Initialize sets up and that translate, rotate and revolution updates
' change.
Imports System.Windows.Media.Media3D

Public Interface ITransformComponent

ReadOnly Property Transform As Transform3D

Sub Initialize()
Sub UpdateTranslateTransform(point As Point3D)
Sub UpdateRotateTransform(rotation As Vector3D)
Sub UpdateRevolutionTransform(revolution As Vector3D)

End Interface
