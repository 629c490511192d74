' Manual-motion trait for percent jogging: it maps the manual states to the PercentJog states and
' changes speed with a SET_MANUAL_SPEED request carrying the speed as a whole number, the same
' text that GetChangeSpeedMessage returns. Aborting sends auto mode and then a fast motor abort,
' and ending a speed change sends nothing.
Namespace MotorStates.MotionTraits

Public Class ManualPercentJogTrait

    Implements IManualMotionTrait

    ''' <summary>
    ''' Motor whose Connection carries the manual-speed and auto-mode requests.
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
        _ForwardState = MotorState.MotorStateEnum.PercentJogForward
        _ReverseState = MotorState.MotorStateEnum.PercentJogReverse
        _StoppedState = MotorState.MotorStateEnum.PercentJogStopped
    End Sub

    Public Sub AbortMotion() Implements IManualMotionTrait.AbortMotion
        ' Leaves manual mode by requesting auto mode before the fast abort.
        _motor.Connection.IssueRequestNow(MotorOpcodes.AUTO_MODE & ",1")
        _motor.AbortMotionFast()
    End Sub

    Public Sub BeginChangeSpeed(direction As Integer, newSpeed As Double) Implements IManualMotionTrait.BeginChangeSpeed
        ' Direction is ignored; CInt rounds to the nearest integer with halves to even, so 2.6
        ' sends 3, 2.5 sends 2 and 3.5 sends 4.
        _motor.Connection.IssueRequestNow(MotorOpcodes.SET_MANUAL_SPEED & ",1," & CInt(newSpeed))
    End Sub

    Public Function GetChangeSpeedMessage(direction As Integer, newSpeed As Double) As String Implements IManualMotionTrait.GetChangeSpeedMessage
        ' Same text that BeginChangeSpeed sends, built without sending it.
        Return MotorOpcodes.SET_MANUAL_SPEED & ",1," & CInt(newSpeed)
    End Function

    Public Sub EndChangeSpeed() Implements IManualMotionTrait.EndChangeSpeed
        ' This intentionally does nothing
    End Sub

End Class

End Namespace
