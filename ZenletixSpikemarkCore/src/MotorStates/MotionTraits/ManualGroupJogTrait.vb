' Manual-motion trait for group jogging: it maps the manual states to the GroupJog forward,
' reverse and stopped states, aborts by fast-stopping the motor and turning group motion off, and
' gives speed changes only as message text from the platform trait, sending nothing itself on
' begin or end.
Namespace MotorStates.MotionTraits

Public Class ManualGroupJogTrait

    Implements IManualMotionTrait

    ''' <summary>
    ''' Motor whose platform trait builds the group-jog requests and which performs the fast abort.
    ''' </summary>
    Private ReadOnly _motor As Motor

    Private _ForwardState As MotorState.MotorStateEnum
    Public ReadOnly Property ForwardState() As MotorState.MotorStateEnum Implements IManualMotionTrait.ForwardState
        Get
            Return _ForwardState
        End Get
    End Property

    Private _ReverseState As MotorState.MotorStateEnum
    Public ReadOnly Property ReverseState() As MotorState.MotorStateEnum Implements IManualMotionTrait.ReverseState
        Get
            Return _ReverseState
        End Get
    End Property

    Private _StoppedState As MotorState.MotorStateEnum
    Public ReadOnly Property StoppedState() As MotorState.MotorStateEnum Implements IManualMotionTrait.StoppedState
        Get
            Return _StoppedState
        End Get
    End Property

    ''' <summary>
    ''' The jog traits keep no acceleration stopping point of their own; these only hold what is set.
    ''' </summary>
    Public Property AccelStoppingPosition() As Double Implements IMotionTrait.AccelStoppingPosition
    ''' <summary>
    ''' Defaults to True, as in the other jog traits.
    ''' </summary>
    Public Property AccelType() As Boolean = True Implements IMotionTrait.AccelType

    Public Sub New(motor As Motor)
        Me._motor = motor
        _ForwardState = MotorState.MotorStateEnum.GroupJogForward
        _ReverseState = MotorState.MotorStateEnum.GroupJogReverse
        _StoppedState = MotorState.MotorStateEnum.GroupJogStopped
    End Sub

    Public Sub AbortMotion() Implements IManualMotionTrait.AbortMotion
        ' Group motion is disabled only after the fast abort has been issued.
        _motor.AbortMotionFast()
        _motor.HardwareInfo.PlatformMotionTrait.DisableGroupMotion()
    End Sub

    Public Sub BeginChangeSpeed(direction As Integer, newSpeed As Double) Implements IManualMotionTrait.BeginChangeSpeed
        ' This intentionally does nothing
    End Sub

    Public Function GetChangeSpeedMessage(direction As Integer, newSpeed As Double) As String Implements IManualMotionTrait.GetChangeSpeedMessage
        ' The text is the platform's group-jog no-accel request, so on PMDMotionTrait the speed
        ' sign follows the direction and on LM629MotionTrait it does not.
        Return _motor.HardwareInfo.PlatformMotionTrait.GetGroupJogNoAccelMessage(direction, newSpeed)
    End Function

    Public Sub EndChangeSpeed() Implements IManualMotionTrait.EndChangeSpeed
        ' This intentionally does nothing
    End Sub

End Class

End Namespace
