' Formats a byte array for display as comma-separated hexadecimal literals, in one direction only.
Imports System.Globalization
Imports System.Windows.Data
Namespace Converters
    Public Class ByteArrayToPrettyStringConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object,
                                ByVal targetType As Type,
                                ByVal parameter As Object,
                                ByVal culture As CultureInfo) _
            As Object Implements IValueConverter.Convert
            Dim hexes As New List(Of String)

            ' value must be a Byte array for the cast and the loop to succeed.
            For Each b As Byte In CType(value, Byte())
                ' X2 pads to two uppercase digits, so byte 10 becomes 0x0A and 255 becomes 0xFF.
                hexes.Add(String.Format("0x{0:X2}", b))
            Next

            ' For bytes {1, 171} the result is "0x01, 0xAB"; an empty array gives an empty string.
            Return String.Join(", ", hexes)
        End Function

        Public Function ConvertBack(ByVal value As Object,
                                    ByVal targetType As Type,
                                    ByVal parameter As Object,
                                    ByVal culture As CultureInfo) _
            As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
