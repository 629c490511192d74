' Holds colour and line thickness for the hidden and the front outline boxes.
Imports System
Imports System.Windows.Media

Public Structure OutlineStyle

    Public Property HiddenColor As Color
    Public Property FrontColor As Color

    Public Property HiddenThickness As Double
    Public Property FrontThickness As Double

End Structure
