Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Shows a duration in seconds as minutes, seconds and tenths, so 83.25 shows as "1:23.3".
    ''' Anything that is not a number shows as empty text.
    ''' </summary>
    Public Class CueVMDurationConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If Not IsNumeric(value) Then Return String.Empty
            Return TimeSpan.FromSeconds(Math.Round(CDbl(value), 1)).ToString("m\:ss\.f")
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
