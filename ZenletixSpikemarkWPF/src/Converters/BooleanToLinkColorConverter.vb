' Turns a Boolean into a brush: light salmon for True, and light gray for False or for any value
' that is not a Boolean.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters
    Public Class BooleanToLinkColorConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Static locals are set once, on the first call, and every later call reuses them.
            Static ifTrue As Brush = Brushes.LightSalmon
            Static ifFalse As Brush = Brushes.LightGray

            If TypeOf value Is Boolean Then
                If CBool(value) Then
                    Return ifTrue
                Else
                    Return ifFalse
                End If
            End If

            ' Non-Boolean input, including Nothing, falls back to the gray brush instead of
            ' throwing.
            Return ifFalse
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' ConvertBack ignores its input and always reports False.
            Return False
        End Function
    End Class
End Namespace
