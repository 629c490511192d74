' Enables a control when the count in values(0) is at least 1 and the flag in values(1) is False;
' it inherits IsConnectedConverter but does not call it.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class IsADriveIdleAndMotorsPresentInGroupAndNotRunOnlyConvert
    Inherits IsConnectedConverter
    Implements IMultiValueConverter

    Public Overloads Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' The count is compared late-bound: 0 gives False, 2 with a False flag gives True, and 2
        ' with a True flag gives False.
        If values(0) < 1 Then
            Return False
        ElseIf CBool(values(1)) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Overloads Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
