''' <summary>
''' Pairs a settable set of motion parameters with a current speed value.
''' </summary>
Public Interface IMotionParameterProvider
    Property MotionParameters As IMotionParameters
    Property CurrentSpeed As Double
End Interface
