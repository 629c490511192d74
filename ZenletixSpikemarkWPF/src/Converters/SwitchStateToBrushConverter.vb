' Picks a fill brush for a stagehand's switch state, converting one way only.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore

Namespace Converters

    ''' <summary>
    ''' Clear shows green and Activated shows crimson. Any other switch state falls back to dark gray.
    ''' </summary>
    Public Class SwitchStateToBrushConverter
        Implements IValueConverter

        ''' <summary>
        ''' Every call builds a new SolidColorBrush, so no two bound elements share a brush
        ''' instance. The value is first converted to the SwitchState type nested in Stagehand.
        ''' </summary>
        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Select Case CType(value, SpikemarkCore.Stagehand.SwitchState)
                Case Stagehand.SwitchState.Clear
                    Return New SolidColorBrush(Colors.ForestGreen)
                Case Stagehand.SwitchState.Activated
                    Return New SolidColorBrush(Colors.Crimson)
                ' Keeps any other state painted, instead of leaving the target without a brush.
                Case Else
                    Return New SolidColorBrush(Colors.DarkGray)
            End Select
        End Function

        ''' <summary>
        ''' Throws, so any binding that tries to write a brush back fails.
        ''' </summary>
        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class

End Namespace
