''' <summary>
''' Gives read-only access to the single Motor an implementer exposes.
''' </summary>
Public Interface IMotorProperty

    ReadOnly Property Motor As Motor

End Interface
