Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' True when a looping cue's duration cannot loop: it is not a number or not above zero.
    ''' </summary>
    Public Class IfLoopingDurationIsInvalidConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return Not IsNumeric(value) OrElse CDbl(value) <= 0
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
