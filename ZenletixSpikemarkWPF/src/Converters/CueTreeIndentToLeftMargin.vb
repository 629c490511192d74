Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Turns a tree depth into a left margin of one tree indent (19) per level, so depth 2 gives a
    ''' left margin of 38.
    ''' </summary>
    Public Class CueTreeIndentToLeftMargin
        Implements IValueConverter

        Private Const INDENT As Double = 19

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If Not IsNumeric(value) Then Return New Thickness(0)
            Return New Thickness(CDbl(value) * INDENT, 0, 0, 0)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
