' Manual-motion trait for velocity jogging: it maps the manual states to the VelocityJog states
' and builds speed changes from the platform trait's velocity-jog no-accel request. Beginning a
' speed change sends that request at once, and ending it sends the platform's start-motion
' request, so a speed change is a pair of calls: begin, then end.
Namespace MotorStates.MotionTraits

Public Class ManualVelocityJogTrait

    Implements IManualMotionTrait

    ''' <summary>
    ''' Motor giving access to the Connection and the platform trait.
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
    Public Property AccelType() As Boolean = True Implements IMotionTrait.AccelType

    Public Sub New(motor As Motor)
        Me._motor = motor
        _ForwardState = MotorState.MotorStateEnum.VelocityJogForward
        _ReverseState = MotorState.MotorStateEnum.VelocityJogReverse
        _StoppedState = MotorState.MotorStateEnum.VelocityJogStopped
    End Sub

    Public Sub AbortMotion() Implements IManualMotionTrait.AbortMotion
        ' Uses the motor's regular AbortMotion, not the fast abort used by the group and percent
        ' jog traits.
        _motor.AbortMotion()
    End Sub

    Public Sub BeginChangeSpeed(direction As Integer, newSpeed As Double) Implements IManualMotionTrait.BeginChangeSpeed
        ' The request text comes from GetChangeSpeedMessage, so both paths send identical text.
        Dim s As String = GetChangeSpeedMessage(direction, newSpeed)
        _motor.Connection.IssueRequestNow(s)
    End Sub

    Public Function GetChangeSpeedMessage(direction As Integer, newSpeed As Double) As String Implements IManualMotionTrait.GetChangeSpeedMessage
        Return _motor.HardwareInfo.PlatformMotionTrait.GetVelocityJogNoAccelMessage(direction, newSpeed)
    End Function

    Public Sub EndChangeSpeed() Implements IManualMotionTrait.EndChangeSpeed
        ' Sends START_MOTION through the platform trait after the speed request from
        ' BeginChangeSpeed.
        _motor.HardwareInfo.PlatformMotionTrait.StartMotion()
    End Sub

End Class

End Namespace
