' Subtracts a fixed amount, passed as the converter parameter, from a bound number, one way only.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    Public Class SubtractConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' Both sides go through Double.Parse, so each must read as a number in the current
            ' culture. A value of 300 with a parameter of 20 gives 280, while a Nothing value or
            ' non-numeric text throws.
            Return Double.Parse(value) - Double.Parse(parameter)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
