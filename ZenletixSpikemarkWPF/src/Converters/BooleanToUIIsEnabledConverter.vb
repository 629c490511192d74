' Passes a Boolean through in both directions, coercing the bound value with CBool so an IsEnabled
' binding receives a real Boolean.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class BooleanToUIIsEnabledConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Nothing converts to False, a string such as "True" is parsed, and anything that
            ' cannot convert throws.
            Return CBool(value)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return CBool(value)
        End Function
    End Class
End Namespace
