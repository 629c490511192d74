Imports System.Globalization
Imports System.Net
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Shows a show-control connection's RemoteAddress as text and parses the text back. A bad
    ''' address makes IPAddress.Parse throw, as the connections' SetIP does, so the binding keeps
    ''' the old address.
    ''' </summary>
    Public Class IPAddressToStringConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return value?.ToString()
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return IPAddress.Parse(CStr(value))
        End Function
    End Class

End Namespace
