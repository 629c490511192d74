''' <summary>
''' Units a position value may be expressed in: linear, angular or raw counts.
''' </summary>
Public Enum PositionUnits
    counts
    inches
    feet
    millimeters
    degrees
    meters
End Enum
