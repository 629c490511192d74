' Lets a ComboBoxItem with empty content stand for "no selection": such an item becomes Nothing,
' while every other value, in either direction, passes through unchanged.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Converters
Public Class ComboBoxNullConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim comboBoxItem As ComboBoxItem = TryCast(value, ComboBoxItem)
        If comboBoxItem Is Nothing Then Return value

        ' Content is an Object, so this compares late-bound as a string; Content of Nothing also
        ' equals "" and so yields Nothing.
        If comboBoxItem.Content = "" Then
            Return Nothing
        End If
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace
