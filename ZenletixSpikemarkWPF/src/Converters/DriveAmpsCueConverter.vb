' Shows a cue number, or the text "No queue" when the number equals Integer.MinValue.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class DriveAmpsCueConverter
    Implements IValueConverter

    Public Function Convert(value As Object,
                            targetType As Type,
                            parameter As Object,
                            ByVal culture As CultureInfo) _
        As Object Implements IValueConverter.Convert
        ' value is read late-bound, so any object exposing CueNumber works; an object without that
        ' member throws at run time.
        If value.CueNumber = Integer.MinValue Then
            Return "No queue"
        End If
        Return value.CueNumber
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
                                ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
