' Wraps a ModelVisual3D whose transform and size can be changed, either whole or one dimension at
' a time.
Imports System.Windows.Media.Media3D

Public Interface IRenderable

    ReadOnly Property Visual As ModelVisual3D

    Sub UpdateTransform(newTransform As Transform3D)
    Sub SetSize(newSize As Size3D)
    Sub SetHeight(height As Double)
    Sub SetWidth(width As Double)
    Sub SetLength(length As Double)

End Interface
