''' <summary>
''' Kinds of wagon mechanism: winch, turntable or periaktos.
''' </summary>
Public Enum WagonType
    winch
    turntable
    periaktos
End Enum
