' Paints the bound item orange when it is the same object as the converter parameter, and gives no
' brush otherwise.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters

    Public Class SelectedToBrushConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' Compares references, so equal but separate objects never match, including separately
            ' boxed numbers. Two Nothing values do match and get orange.
            If value Is parameter Then
                Return New SolidColorBrush(Colors.Orange)
            End If
            Return Nothing
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class

End Namespace
