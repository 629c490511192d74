' Produces the label for a spike. It shows the spike's name when it has one, and otherwise its
' numeric value followed by a suffix for the chosen position units.
Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes

Namespace Converters

    Public Class SpikeToTextConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Dim spike As Spike = values(0)
            Dim positionType As PositionUnits = values(1)
            ' An empty name and Nothing both count as empty here, because VB compares Nothing
            ' equal to an empty string, so either switches to the numeric form.
            If spike.Name = "" Then
                Dim unit As String = ""
                ' A unit with no case below keeps an empty suffix, so the number is shown bare.
                Select Case positionType
                    Case PositionUnits.Counts
                        unit = " cts"
                    Case PositionUnits.Degrees
                        unit = Chr(176)
                    Case PositionUnits.Feet
                        unit = "'"
                    Case PositionUnits.Inches
                        unit = """"
                    Case PositionUnits.Millimeters
                        unit = "mm"
                End Select
                ' The pattern groups thousands and keeps at most two decimals, dropping trailing
                ' zeros. A value of 1234.5 in feet shows as 1,234.5', and 0.004 shows as 0.
                Return Format(spike.Value, "###,###,###,##0.##") & unit
            Else
                Return spike.Name
            End If
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class

End Namespace
