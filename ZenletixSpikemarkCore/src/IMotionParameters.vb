''' <summary>
''' Speed, acceleration and deceleration held as settable Double values.
''' </summary>
Public Interface IMotionParameters
    Property Speed As Double
    Property Acceleration As Double
    Property Deceleration As Double
End Interface
