' Multiplies a bound number by a factor passed as the converter parameter, one way only.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    Public Class ScaleByConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' Both are converted to Double before multiplying, so a value of 200 with a factor of
            ' 0.5 gives 100. A Nothing parameter converts to 0 and yields 0.
            Dim v As Double = value
            Dim p As Double = parameter
            Return v * p
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New System.NotImplementedException
        End Function

    End Class

End Namespace
