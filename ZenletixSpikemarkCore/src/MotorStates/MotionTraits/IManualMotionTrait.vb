Namespace MotorStates.MotionTraits

''' <summary>
''' Interface for dealing when your motion state transitions
''' must includes jogging, motion and will mandate a transition
''' to some kind of manual moves state
''' </summary>
''' <remarks></remarks>
Public Interface IManualMotionTrait
    Inherits IMotionTrait

    ''' <summary>
    ''' StoppedState is used for zero speed or direction -1. ReverseState is used for direction 0
    ''' with a positive speed.
    ''' </summary>
    ReadOnly Property StoppedState() As MotorState.MotorStateEnum
    ReadOnly Property ReverseState() As MotorState.MotorStateEnum
    ReadOnly Property ForwardState() As MotorState.MotorStateEnum

    'These commands can cause state transitions
    Sub BeginChangeSpeed(direction As Integer, newSpeed As Double)
    Sub EndChangeSpeed()
    Sub AbortMotion()

    Function GetChangeSpeedMessage(direction As Integer, newSpeed As Double) As String

End Interface

End Namespace
