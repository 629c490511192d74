Namespace MotorStates.MotionTraits

''' <summary>
''' Interface for dealing with a certain kind
''' of motion, be it jog, movement, etc
''' </summary>
''' <remarks></remarks>
Public Interface IMotionTrait

    ''' <summary>
    ''' In ManualMotionTraitBase the stopping position reads and writes the motor's MinReverse
    ''' position.
    ''' </summary>
    Property AccelStoppingPosition() As Double
    Property AccelType() As Boolean

End Interface

End Namespace
