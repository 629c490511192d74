' Extends IsConnectedConverter with drive checks. After the base confirms a connected,
' non-simulated link from values 0 and 1, it also requires three more results. These are the
' drive-detected check on values(2), the drive-idle check on values(3), and a False flag in
' values(4).
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class IsConnectedAndIdleDriveConverter
    Inherits IsConnectedConverter
    Implements IMultiValueConverter

    Public Overloads Function Convert(ByVal values() As Object,
                                      ByVal targetType As Type,
                                      ByVal parameter As Object,
                                      ByVal culture As CultureInfo) _
        As Object Implements IMultiValueConverter.Convert
        ' The base receives the whole array, so values 0 and 1 must keep the meaning the base
        ' expects.
        If CBool(MyBase.Convert(values, targetType, parameter, culture)) = True Then
            Dim driveDetected As New DriveDetectedConverter
            Dim driveNotIdle As New DriveIdleConverter
            Dim invertBool As New InverseBooleanConverter
            ' And evaluates all three converters; since DriveDetectedConverter and
            ' DriveIdleConverter return False for any input, this yields False even with a live
            ' connection.
            Return _
                driveDetected.Convert(values(2), targetType, parameter, culture) And
                driveNotIdle.Convert(values(3), targetType, parameter, culture) And
                invertBool.Convert(values(4), targetType, parameter, culture)
        End If

        Return False
    End Function

    Public Overloads Function ConvertBack(ByVal value As Object,
                                                    ByVal targetTypes() As Type,
                                                    ByVal parameter As Object,
                                                    ByVal culture As CultureInfo) _
        As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
