Namespace MotorStates.MotionTraits
    Public Interface IManualMotionTrait

        ''' <summary>
        ''' Each trait reports which MotorStateEnum value means forward, reverse or stopped for it.
        ''' </summary>
        ReadOnly Property ForwardState As MotorState.MotorStateEnum
        ReadOnly Property ReverseState As MotorState.MotorStateEnum
        ReadOnly Property StoppedState As MotorState.MotorStateEnum

        Sub AbortMotion()

        Sub BeginChangeSpeed(ByVal direction As Integer, ByVal newSpeed As Double)

        Sub EndChangeSpeed()

        ''' <summary>
        ''' Takes the same arguments as BeginChangeSpeed but returns a String.
        ''' </summary>
        Function GetChangeSpeedMessage(ByVal direction As Integer, ByVal newSpeed As Double) As String

    End Interface
End Namespace
