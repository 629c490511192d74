' Draws a small rounded square whose fill reflects a stagehand's switch state. The shape itself is
' returned as the binding result, one way only.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports System.Windows.Shapes

Namespace Converters

    Public Class SwitchStateToGlyphConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' A new Rectangle is built on every call because a WPF element can have only one
            ' visual parent, so a shared shape could not be shown in two places.
            Dim r As New Rectangle
            r.Width = 20
            r.Height = 20
            ' Corner radii of 3 on a 20 by 20 square round the corners slightly, and the 2-unit
            ' gray stroke outlines the square in every state.
            r.RadiusX = 3
            r.RadiusY = 3
            r.Stroke = Brushes.Gray
            r.StrokeThickness = 2
            ' Colors match SwitchStateToBrushConverter: green for Clear, crimson for Activated, dark gray
            ' otherwise.
            Select Case CType(value, SpikemarkCore.Stagehand.SwitchState)
                Case Stagehand.SwitchState.Clear
                    r.Fill = New SolidColorBrush(Colors.ForestGreen)
                    Return r
                Case Stagehand.SwitchState.Activated
                    r.Fill = New SolidColorBrush(Colors.Crimson)
                    Return r
                Case Else
                    r.Fill = New SolidColorBrush(Colors.DarkGray)
                    Return r
            End Select
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class

End Namespace
