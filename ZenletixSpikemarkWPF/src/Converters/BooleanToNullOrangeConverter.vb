Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters
''' <summary>
''' Convert a boolean to fill a background with Orange color if its true 
''' 21.4.16 - if the boolean is false we set the background to null (default)
'''          this change allows 'IsMouseOver' trigger to work
''' </summary>
    Public Class BooleanToNullOrangeConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object,
                                     ByVal targetType As Type,
                                     ByVal parameter As Object,
                                     ByVal culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
            ' CBool reads Nothing as False, so an unset source also leaves the background empty. A
            ' value CBool cannot convert throws InvalidCastException.
            If CBool(value) Then
                Return Brushes.Orange
            Else
                Return Nothing
            End If
        End Function

        Public Function ConvertBack(ByVal value As Object,
                                         ByVal targetType As Type,
                                         ByVal parameter As Object,
                                         ByVal culture As CultureInfo) _
            As Object Implements IValueConverter.ConvertBack
            ' One-way only: a two-way binding throws here as soon as the target value changes.
            Throw New NotImplementedException
        End Function
    End Class

End Namespace
