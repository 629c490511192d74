Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Turns a numeric group motion status code into a short label; each code maps to exactly one
''' label.
''' </summary>
Public Class GroupMotionStatusToTextConverter
    Implements IValueConverter

    ''' <summary>
    ''' The comparisons are late-bound, so this compiles only with Option Strict Off.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object,
            culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Compared late-bound, so any numeric type or enum works. Codes outside 0 to 6 give an
        ' empty label.
        If value = 0 Then
            Return "Group Ok"
        ElseIf value = 1 Then
            Return "Group Timeout"
        ElseIf value = 2 Then
            Return "Failed To Send"
        ElseIf value = 3 Then
            Return "Failed To Receive"
        ElseIf value = 4 Then
            Return "I Faulted"
        ElseIf value = 5 Then
            Return "Group Faulted"
        ElseIf value = 6 Then
            Return "Position Error"
        End If

        Return ""
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
            culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' ConvertBack throws, so the label can only be shown and must never be bound two-way.
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
