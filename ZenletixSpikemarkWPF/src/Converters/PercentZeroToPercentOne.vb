Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Maps a percentage (0 to 100) onto the range MinOfTarget to MaxOfTarget, 0 to 1 by default,
    ''' so 25 gives 0.25. ConvertBack maps a value of that range back to a percentage.
    ''' </summary>
    Public Class PercentZeroToPercentOne
        Implements IValueConverter

        Public Property MinOfTarget As Double = 0
        Public Property MaxOfTarget As Double = 1

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If Not IsNumeric(value) Then Return Nothing
            Return MinOfTarget + CDbl(value) / 100 * (MaxOfTarget - MinOfTarget)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If Not IsNumeric(value) Then Return Nothing
            Return (CDbl(value) - MinOfTarget) / (MaxOfTarget - MinOfTarget) * 100
        End Function

    End Class

End Namespace
