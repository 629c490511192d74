' Returns the larger of two bound Double values in a multi-value binding.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    Public Class ReturnLargerConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            ' Only the first value is type-checked. When it is not a Double, Nothing is returned,
            ' and the second value is converted without any check. Example: 120.0 and 80.5 give
            ' 120.0.
            If Not TypeOf (values(0)) Is Double Then Return Nothing
            Dim first As Double = values(0)
            Dim second As Double = values(1)
            Return Math.Max(first, second)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class

End Namespace
