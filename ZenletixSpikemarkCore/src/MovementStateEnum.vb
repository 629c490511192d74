''' <summary>
''' States a movement's Status reports, from unloaded through complete, faulted or inactive.
''' </summary>
Public Enum MovementStateEnum
    unloaded
    partiallyLoaded
    loaded
    running
    complete
    faulted
    inactive
End Enum
