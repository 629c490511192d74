' Returns False only for the exact text "D700 Series" and True for every other value.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class IsA800DriveConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' String equality is exact and case-sensitive, so "d700 series" or extra spaces give True;
        ' a value of Nothing throws.
        If value.Equals("D700 Series") Then Return False       'Our D700 does not require resets. 
        Return True
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
