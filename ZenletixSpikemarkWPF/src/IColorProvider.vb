' Exposes a color, a matching brush and an opacity, and raises ColorChanged carrying the new
' color.
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Interface IColorProvider

    Event ColorChanged(sender As Object, e As Color)

    ReadOnly Property Color As Color
    ReadOnly Property Brush As Brush
    ReadOnly Property Opacity As Double

End Interface
