' Shared base for manual-jog stopped states, driven by a MotionTrait that a subclass assigns
' (GroupJogStopped does so in its constructor) and that names the forward, reverse and stopped
' states. A positive speed with a direction switches to the trait's running state, while
' zero-speed or direction -1 requests stay here.
Imports ZENLETIX.Common

Namespace MotorStates

Public MustInherit Class ManualMotionStopBase
    Inherits MotionBase

    Protected Property MotionTrait As MotorStates.MotionTraits.IManualMotionTrait

    Public Sub New(motor As Motor)
        MyBase.New(motor)
    End Sub

    ''' <summary>
    ''' Returns -1 when the request was handled here (speed counted as zero, or direction -1) and 0
    ''' otherwise; for example direction 1 at speed 5 sets ForwardState and returns 0, so the caller
    ''' can hand the request on.
    ''' </summary>
    Protected Function BeginChangeSpeed(direction As Integer, newSpeed As Double) As Double
        ' Whenever the speed is changed, the LM629 will automatically go into manual mode.  Thus, GroupState
        ' will no longer function unless it is turned back on.  To account for this, setting the speed is
        ' disabled when group motion is enabled.
        If (direction = 1) AndAlso (newSpeed > 0) Then
            SetMotorState(MotionTrait.ForwardState)
        End If

        If (direction = 0) AndAlso (newSpeed > 0) Then
            SetMotorState(MotionTrait.ReverseState)
        End If

        If (Doubles.AreEqual(newSpeed, 0, 0.001)) Or (direction = -1) Then
            ValidBeginChangeSpeedAction(direction, newSpeed)
        Else
            Return 0
        End If

        Return -1
    End Function

    Public Overrides Sub ExcessivePositionError()
        AbortMotion()
        SetMotorState(MotorState.MotorStateEnum.PositionError)
    End Sub

    ''' <summary>
    ''' Follows the same cases as BeginChangeSpeed but returns the trait's message text instead of
    ''' acting, and Nothing when the request is neither zero-speed nor direction -1.
    ''' </summary>
    Public Overrides Function GetJogMessage(direction As Integer, newSpeed As Double) As String
        If (direction = 1) AndAlso (newSpeed > 0) Then
            SetMotorState(MotionTrait.ForwardState)
        End If

        If (direction = 0) AndAlso (newSpeed > 0) Then
            SetMotorState(MotionTrait.ReverseState)
        End If

        If (Doubles.AreEqual(newSpeed, 0, 0.001)) Or (direction = -1) Then
            Return MotionTrait.GetChangeSpeedMessage(direction, newSpeed)
        Else
            Return Nothing
        End If
    End Function

    Protected Sub EndChangeSpeed()
        MotionTrait.EndChangeSpeed()
    End Sub

    Protected Sub AbortMotion()
        MotionTrait.AbortMotion()
        TransitionToIdleOrFaulted()
    End Sub

    Protected Overridable Sub ValidBeginChangeSpeedAction(direction As Integer, newSpeed As Double)
        MotionTrait.BeginChangeSpeed(direction, newSpeed)
    End Sub

End Class

End Namespace
