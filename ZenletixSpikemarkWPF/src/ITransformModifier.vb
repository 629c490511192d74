' Takes a Transform3D and modifies it, returning nothing.
Imports System.Windows.Media.Media3D

Public Interface ITransformModifier

	Sub Modify(transform As Transform3D)

End Interface
