Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Adds the ConverterParameter to a Double, so a wagon diameter of 4 with parameter 0.375 gives
    ''' a track diameter of 4.375. ConvertBack subtracts it again.
    ''' </summary>
    Public Class AddConstantConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If Not TypeOf (value) Is Double Then
                Return Nothing
            End If

            Return CType(value, Double) + CType(parameter, Double)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If Not TypeOf (value) Is Double Then
                Return Nothing
            End If

            Return CType(value, Double) - CType(parameter, Double)
        End Function

    End Class

End Namespace
