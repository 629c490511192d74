Imports Zenletix.Logging

Namespace MotorStates.MotionTraits

''' <summary>
''' Baseline trait for all types of manual jogging/moving
''' </summary>
''' <remarks></remarks>
Public MustInherit Class ManualMotionTraitBase
    Implements IManualMotionTrait

    'Needs to be accessible by inherited traits and states
    Protected _motor As Motor

    ''' <summary>
    ''' The state passed in when the axis is stopped
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property StoppedState() As MotorState.MotorStateEnum Implements IManualMotionTrait.StoppedState

    ''' <summary>
    ''' The state passed in when the axis is moving in reverse
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property ReverseState() As MotorState.MotorStateEnum Implements IManualMotionTrait.ReverseState

    ''' <summary>
    ''' The state passed in when the axis is moving forward
    ''' </summary>
    Public MustOverride ReadOnly Property ForwardState() As MotorState.MotorStateEnum Implements IManualMotionTrait.ForwardState


    ''' <summary>
    ''' Constructor
    ''' Saves a reference to the motor
    ''' </summary>
    ''' <param name="motor"></param>
    ''' <remarks></remarks>
    Public Sub New(motor As Motor)
        _motor = motor
    End Sub

    ''' <summary>
    ''' Begins to zero velocity at the designated DecelerationPosition
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub EndChangeSpeed() Implements IManualMotionTrait.EndChangeSpeed
        ' The base version only logs. AbortMotion calls it, so for a trait that does not override
        ' this method, an abort only writes this log entry.
        ActivityLog.LogError(Me, "Motor " & _motor.Id.ToString() & " received unexptected command to EndChangeSpeed while state was " & _motor.State.ToString)
    End Sub

    Public MustOverride Sub BeginChangeSpeed(direction As Integer, newSpeed As Double) Implements IManualMotionTrait.BeginChangeSpeed

    Public Sub AbortMotion() Implements IManualMotionTrait.AbortMotion
        EndChangeSpeed()
    End Sub

    Public MustOverride Function GetChangeSpeedMessage(direction As Integer, newSpeed As Double) As String Implements IManualMotionTrait.GetChangeSpeedMessage

    Public Overridable Property AccelStoppingPosition() As Double Implements IMotionTrait.AccelStoppingPosition
        Get
            ' The stopping position is stored as the motor's maximum reverse position, so setting
            ' it changes MinReverse as read back here.
            Return _motor.Position.MinReverse
        End Get
        Set(value As Double)
            _motor.Position.MinReverse = value
        End Set
    End Property

    Public Overridable Property AccelType() As Boolean Implements IMotionTrait.AccelType
        Get
            ' Always True in the base, and the setter discards its value. A derived trait must
            ' override both to keep a value.
            Return True

        End Get
        Set(value As Boolean)
            'No accel trait, so do nothing?
        End Set
    End Property

End Class
End Namespace
