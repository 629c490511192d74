Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore

Namespace Converters

    ''' <summary>
    ''' True means Shared. Any value other than Shared or Sole shows as False, and binding that back
    ''' stores Sole.
    ''' </summary>
    Public Class TurntableToWagonStyleConverter
        Implements IValueConverter

        ''' <summary>
        ''' Values round-trip. Shared becomes True, which ConvertBack turns back into Shared. Sole
        ''' becomes False and comes back as Sole.
        ''' </summary>
        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Select Case CType(value, WagonType)
                Case WagonType.Shared
                    Return True
                Case WagonType.Sole
                    Return False
                Case Else
                    Return False
            End Select
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' The Object value is converted to Boolean implicitly, so the target must send back
            ' something that converts, such as True or False. A value that converts to False falls
            ' through to Sole.
            If value Then
                Return WagonType.Shared
            End If
            Return WagonType.Sole
        End Function

    End Class

End Namespace
