' Shows an element when a flag is True and collapses it when the flag is False; the reverse
' direction turns Visible back into True.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
    Public Class BooleanToUiCollapsedConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object,
                                ByVal targetType As Type,
                                ByVal parameter As Object,
                                ByVal culture As CultureInfo) _
            As Object Implements IValueConverter.Convert
            ' Collapsed rather than Hidden takes the element out of layout, so it leaves no empty
            ' space.
            Return If(CBool(value), Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(ByVal value As Object,
                                    ByVal targetType As Type,
                                    ByVal parameter As Object,
                                    ByVal culture As CultureInfo) _
            As Object Implements IValueConverter.ConvertBack
            ' Hidden and Collapsed both map back to False; only Visible yields True.
            Return value = Visibility.Visible
        End Function
    End Class
End Namespace
