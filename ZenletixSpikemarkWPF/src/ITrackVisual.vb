' Defines the X, Y and Z axis and linear or rotational motion enums, plus a one-axis track visual
' with start and end positions, visibility, transform and color updates.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public Enum Axis
	X
	Y
	Z
End Enum


Public Enum MotionType
	Linear
	Rotational
End Enum


   Public Interface ITrackVisual

	ReadOnly Property Track As ModelVisual3D

	ReadOnly Property Axis As Axis

	Property StartPosition As Double

	Property EndPosition As Double

	Sub ToggleVisibility(isVisible As Boolean)

	Sub UpdateTransform(newTransform As Transform3D)

       Sub UpdateColor(color As Color)
       Sub UpdateColor(color As SolidColorBrush)
	Sub UpdateMaterial(material As Material)

End Interface
