Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore

Namespace Converters
''' <summary>
''' Turns a showstopper node status into a colour: green when clear, crimson when engaged, and grey
''' for anything else.
''' </summary>
Public Class EStopStatusToBrushConverter
    Implements IValueConverter

    ''' <summary>
    ''' The brushes come from the shared Brushes class and are frozen, so a caller that needs to
    ''' change a colour must clone it first.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing becomes the enum's zero value, and a value of another type throws.
        Select Case CType(value, ShowstopperNode.ShowstopperNodeStatus)
            Case ShowstopperNode.ShowstopperNodeStatus.Clear
                Return Brushes.ForestGreen
            ' Unknown uses the same grey as an unrecognised status.
            Case ShowstopperNode.ShowstopperNodeStatus.Unknown
                Return Brushes.Gray
            Case ShowstopperNode.ShowstopperNodeStatus.Engaged
                Return Brushes.Crimson
            Case Else
                Return Brushes.Gray
        End Select
    End Function

    ''' <summary>
    ''' ConvertBack throws, so the binding must be one-way; the colour can't be turned back into a
    ''' status.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
