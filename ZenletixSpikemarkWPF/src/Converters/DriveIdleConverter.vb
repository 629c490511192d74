' Answers False for every input, so controls bound through it stay disabled. Where other
' converters here combine its result with And, it forces that And to be False as well.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class DriveIdleConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object,
                            ByVal targetType As Type,
                            ByVal parameter As Object,
                            ByVal culture As CultureInfo) _
        As Object Implements IValueConverter.Convert
        Return False
    End Function

    Public Function ConvertBack(ByVal value As Object,
                                ByVal targetType As Type,
                                ByVal parameter As Object,
                                ByVal culture As CultureInfo) _
        As Object Implements IValueConverter.ConvertBack
        ' ConvertBack throws NotImplementedException, so any binding that writes back through this
        ' converter fails.
        Throw New NotImplementedException
    End Function
End Class
End Namespace
