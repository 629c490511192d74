Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' SingleDrivEModel seemed like a grand idea back then
    ''' However, it turns out that we can now support both drives, hotswap them as we wish
    ''' For now, this just disables every control that is tied to something that
    ''' doesn't apply to this drive model
    ''' 9.12.16
    ''' </summary>
    Public Class DriveDetectedConverter
        Implements IValueConverter

        ''' <summary>
        ''' Always returns False and ignores the value. Every And chain built on it therefore gives
        ''' False, as in IsConnectedDriveConverter, IsConnectedAndIdleDriveConverter and the first
        ''' branch of DriveResetConverter.
        ''' </summary>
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
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
