' Maps a Boolean to a list position and back, so True selects index 0 and False selects index 1,
' as for a two-option selector bound to a flag.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    Public Class BooleanToIndexConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object,
                                     ByVal targetType As Type,
                                     ByVal parameter As Object,
                                     ByVal culture As CultureInfo) _
            As Object Implements IValueConverter.Convert
            ' CBool throws on values it cannot convert, and Nothing becomes False, which gives
            ' index 1.
            Return If(CBool(value), 0, 1)
        End Function

        Public Function ConvertBack(ByVal value As Object,
                                         ByVal targetType As Type,
                                         ByVal parameter As Object,
                                         ByVal culture As CultureInfo) _
            As Object Implements IValueConverter.ConvertBack
            ' Only index 0 maps back to True; 1, -1 or any other index gives False.
            Return CInt(value) = 0
        End Function
    End Class
End Namespace
