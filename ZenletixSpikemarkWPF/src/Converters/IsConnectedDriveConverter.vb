' Adds the drive-detected check on values(2) to the base connection check, so True needs a
' connected, non-simulated link and a detected drive.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class IsConnectedDriveConverter
    Inherits IsConnectedConverter
    Implements IMultiValueConverter

    Public Overloads Function Convert(ByVal values() As Object,
                                      ByVal targetType As Type,
                                      ByVal parameter As Object,
                                      ByVal culture As CultureInfo) _
        As Object Implements IMultiValueConverter.Convert
        ' The base receives the whole array and decides from values 0 and 1.
        If CBool(MyBase.Convert(values, targetType, parameter, culture)) = True Then
            Dim driveDetected As New DriveDetectedConverter

            ' DriveDetectedConverter returns False for any input, so even a connected link yields
            ' False here.
            Return driveDetected.Convert(values(2), targetType, parameter, culture)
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
