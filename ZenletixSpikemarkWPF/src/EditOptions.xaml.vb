''' <summary>
''' Values run 0 to 3 with no gaps, one per unit.
''' </summary>
Public Enum Sizes
    inches = 0                  'these must remain matched to the settings for application.unittype 
    feet = 1                    'and be usable in a MOD function
    millimeters = 2
    degrees = 3
End Enum
