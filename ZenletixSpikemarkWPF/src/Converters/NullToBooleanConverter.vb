' Reports whether a bound value is present as a Boolean, and turns a Boolean back into a present
' or absent object.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    Public Class NullToBooleanConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            If value Is Nothing Then
                Return False
            End If
            Return True
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' True gives back a fresh plain Object, not the original value, so a two-way round
            ' trip keeps only whether something is there.
            If value = False Then
                Return Nothing
            End If
            Return New Object
        End Function
    End Class

End Namespace
