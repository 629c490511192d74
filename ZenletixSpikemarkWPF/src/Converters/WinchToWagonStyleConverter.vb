' Maps a wagon type to a Boolean that is True only for Sole, and maps a Boolean back to Sole or
' Shared, so it can serve a two-way Boolean binding.
Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore

Namespace Converters

    Public Class WinchToWagonStyleConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Select Case CType(value, WagonType)
                Case WagonType.Shared
                    Return False
                Case WagonType.Sole
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' The value is treated as a Boolean, so False and Nothing both give Shared. A wagon
            ' type other than Sole or Shared therefore comes back as Shared after a round trip.
            If value Then
                Return WagonType.Sole
            End If
            Return WagonType.Shared
        End Function

    End Class

End Namespace
