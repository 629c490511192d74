' Decides from two bound values whether a live connection is up. A simulated connection in
' values(0) always counts as not connected. Otherwise only a ConnectionState of Connected in
' values(1) gives True. Several converters here inherit this class and call it first.
Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Simulation.Connection

Namespace Converters
Public Class IsConnectedConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object,
                            ByVal targetType As Type,
                            ByVal parameter As Object,
                            ByVal culture As CultureInfo) _
        As Object Implements IMultiValueConverter.Convert
        ' This is checked first, so a simulation reports False even when its state says Connected.
        If TypeOf (values(0)) Is SimConnection Then Return False

        Dim connectionStateAndRunningStatus As ConnectionState
        Try
            ' A value that cannot convert, such as a non-numeric string, is caught and treated as
            ' not connected; Nothing does not throw but becomes the enum's zero value.
            connectionStateAndRunningStatus = CType(values(1), ConnectionState)
        Catch ex As Exception
            Return False
        End Try
        If connectionStateAndRunningStatus = ConnectionState.Connected Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object,
                                            ByVal targetTypes() As Type,
                                            ByVal parameter As Object,
                                            ByVal culture As CultureInfo) _
        As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
