' Shows a dash in place of Double.MinValue or Double.MaxValue and passes every other value through
' unchanged.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class ExtremeDoubleToDashConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Equals needs a boxed Double, so a Single or Integer holding the same number does not
        ' match; a value of Nothing throws.
        If (value.Equals(Double.MinValue) Or value.Equals(Double.MaxValue)) Then
            Return "-"
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
