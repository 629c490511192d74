Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Shows a view model by its ToString; no view model shows as empty text.
    ''' </summary>
    Public Class VMToStringConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing Then Return String.Empty
            Return value.ToString()
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
