' Shared base for manual-jog reverse states, combining ReverseMotionBase's limit and interlock
' checks with a MotionTrait that a subclass assigns. A reverse request with positive speed is
' applied only when reverse is not inhibited, a forward request switches to the trait's forward
' state, and zero-speed or direction -1 requests switch to its stopped state.
Imports ZENLETIX.Common
Imports ZENLETIX.Logging

Namespace MotorStates

Public MustInherit Class ManualReverseMotionBase
    Inherits ReverseMotionBase

    Protected Property MotionTrait As MotorStates.MotionTraits.IManualMotionTrait

    Public Sub New(motor As Motor)
        MyBase.New(motor)
    End Sub

    Public Overrides Sub ExcessivePositionError()
        AbortMotion()
        SetMotorState(MotorState.MotorStateEnum.PositionError)
    End Sub

    ''' <summary>
    ''' Returns -1 only when a reverse speed change was applied here, e.g. direction 0 at speed 3
    ''' with no limit or interlock active; a blocked reverse, a forward switch or a stop returns 0.
    ''' </summary>
    Protected Function BeginChangeSpeed(direction As Integer, newSpeed As Double) As Double
        If (direction = 1) AndAlso (newSpeed > 0) Then
            SetMotorState(MotionTrait.ForwardState)
        End If

        If (direction = 0) AndAlso (newSpeed > 0) Then
            If (IsReverseInhibited()) Then
                Return 0
            Else
                ValidBeginChangeSpeedAction(direction, newSpeed)
            End If
        Else
            If (Doubles.AreEqual(newSpeed, 0, 0.001)) Or (direction = -1) Then
                SetMotorState(MotionTrait.StoppedState)
            End If
            Return 0
        End If

        Return -1
    End Function

    ' Hardware changers

    Public Overrides Function GetJogMessage(direction As Integer, newSpeed As Double) As String
        If (direction = 1) AndAlso (newSpeed > 0) Then
            SetMotorState(MotionTrait.ForwardState)
        End If

        If (direction = 0) AndAlso (newSpeed > 0) Then
            If (IsReverseInhibited()) Then
                Return CStr(False)
            Else
                Return MotionTrait.GetChangeSpeedMessage(direction, newSpeed)
            End If
        Else
            If (Doubles.AreEqual(newSpeed, 0, 0.001)) Or (direction = -1) Then
                SetMotorState(MotionTrait.StoppedState)
            End If
        End If

        Return Nothing
    End Function

    Protected Sub EndChangeSpeed()
        MotionTrait.EndChangeSpeed()
    End Sub

    ' General

    Protected Sub AbortMotion()
        ' The trait stops the hardware before the state moves to idle or faulted.
        MotionTrait.AbortMotion()
        TransitionToIdleOrFaulted()
    End Sub

    Protected Overridable Sub ValidBeginChangeSpeedAction(direction As Integer, newSpeed As Double)
        MotionTrait.BeginChangeSpeed(direction, newSpeed)
    End Sub

End Class

End Namespace
