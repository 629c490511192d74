' Supplies a fixed colour, a matching solid brush and an opacity through IColorProvider. All three
' are set once in the constructor, and ColorChanged is never raised here.
Imports System.Windows.Media

Public Class StaticColorProvider
  Implements IColorProvider

  Private _color As Color
  Public ReadOnly Property Color As Color Implements IColorProvider.Color
    Get
      Return _color
    End Get
  End Property

  Private _brush As Brush
  Public ReadOnly Property Brush As Brush Implements IColorProvider.Brush
    Get
      Return _brush
    End Get
  End Property

  Private _opacity As Double
  Public ReadOnly Property Opacity As Double Implements IColorProvider.Opacity
    Get
      Return _opacity
    End Get
  End Property

  Public Event ColorChanged As IColorProvider.ColorChangedEventHandler Implements IColorProvider.ColorChanged

  Sub New(color As Color, Optional opacity As Double = 1.0)
    _color = color
    ' The brush is built from the same colour, so Color and Brush agree; opacity is stored
    ' separately and not applied to the brush.
    _brush = New SolidColorBrush(color)
    _opacity = opacity
  End Sub


End Class
