' Units a load cell reading can be given in: pounds or kilograms.
Imports Zenletix.SpikemarkCore.Collections

Public Enum LoadCellUnits
    Pounds
    Kilograms
End Enum
