''' <summary>
''' Converts a length in a given position unit to feet, using one multiplier or divisor per unit.
''' </summary>
Public Class MeasurementConverter

    ''' <summary>
    ''' Feet and any unlisted unit come back unchanged; e.g. 24 inches gives 2, and 500 millimeters
    ''' gives about 1.64.
    ''' </summary>
    Public Shared Function ConvertToFeet(u As Double, unit As PositionUnits)
        Select Case unit
            Case PositionUnits.inches

                Return ConvertInchesToFeet(u)

            Case PositionUnits.millimeters

                Return ConvertMillimetersToFeet(u)

            Case PositionUnits.meters

                Return ConvertMetersToFeet(u)
            Case PositionUnits.feet
                Return u
            Case Else ' if nothing matches, returns feet
                Return u
        End Select
    End Function

    Public Shared Function ConvertMillimetersToFeet(mm As Double)
        ' This factor is feet per millimeter, one thousandth of the meter factor below.
        Return mm * 0.0032808399
    End Function

    Public Shared Function ConvertMetersToFeet(m As Double)
        Return m * 3.2808399
    End Function

    Public Shared Function ConvertInchesToFeet(inches As Double)
        Return inches / 12
    End Function

End Class
