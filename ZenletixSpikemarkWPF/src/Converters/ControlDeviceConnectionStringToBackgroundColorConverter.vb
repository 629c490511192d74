' Picks a button background brush from a connection state given as text, looking up named brushes
' in the application resources; the mapping runs one way only.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters

    Public Class ControlDeviceConnectionStringToBackgroundColorConverter

        Implements IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object,
                ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

            ' Nothing matches none of the names below and ends with the black brush.
            Dim stringValue As String = CStr(value)
            If (stringValue = "Disconnected" Or stringValue = "Disconnecting") Then
                ' FindResource throws if the key is absent, so each of these brush keys must be
                ' defined in the application's resources.
                Return Application.Current.FindResource("ButtonBackgroundBrush")
            ElseIf stringValue = "Connected" Then
                Return Application.Current.FindResource("ConnectedDeviceButtonBackgroundBrush")
            ElseIf stringValue = "Connecting" Or stringValue = SpikemarkCore.ConnectionState.Connecting.ToString Then
                Return Application.Current.FindResource("ConnectingDeviceButtonBackgroundBrush")
            Else
                ' Any other state text, including unknown names, gets plain black.
                Return Brushes.Black
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
    ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class
End Namespace
