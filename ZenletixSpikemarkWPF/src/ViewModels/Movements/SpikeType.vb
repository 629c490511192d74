' Spike kinds: simple, increment, or the nearest, forward or reverse multiple.
Namespace ViewModels.Movements
Public Enum SpikeType
        Simple
        Increment
        NearestMultiple
        NearestFwdMultiple
        NearestRevMultiple
    End Enum

End Namespace
