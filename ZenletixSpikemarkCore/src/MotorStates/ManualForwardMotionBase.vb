Imports Zenletix.Logging
Imports Zenletix.SpikemarkCore.MotorStates.MotionTraits
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates

''' <summary>
''' Baseclass for motion states who could potentially be forward inhibited
''' </summary>
''' <remarks></remarks>
Public MustInherit Class ManualForwardMotionBase
    Inherits ForwardMotionBase

    ''' <summary>
    ''' Set by each derived state's constructor. Every method below dereferences it, so it must not
    ''' be Nothing once the state is in use.
    ''' </summary>
    Private _ManualMotionTrait As IManualMotionTrait
    Protected Property ManualMotionTrait() As IManualMotionTrait
        Get
            Return _ManualMotionTrait
        End Get
        Set(value As IManualMotionTrait)
            _ManualMotionTrait = value
        End Set
    End Property

    Public Sub New(motor As Motor)
        MyBase.New(motor)
    End Sub

    ''' <summary>
    ''' Slow down and aborts moves, faults, and returns to idle state when entering this method
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ExcessivePositionError()
        ' AbortMotion already runs the idle-or-fault transition. PositionError then overwrites
        ' whatever state that transition chose.
        AbortMotion()
        SetMotorState(MotorState.MotorStateEnum.PositionError)
    End Sub


    ''' <summary>
    ''' Check inhibit flags, then call the appropriate message
    ''' </summary>
    ''' <param name="direction"></param>
    ''' <param name="newSpeed"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function BeginChangeSpeed(direction As Integer, newSpeed As Double) As Double
        ' Returns -1 when the forward change went to ValidBeginChangeSpeedAction and 0 in every
        ' other case. Callers treat 0 as a request to replay on the current state.
        Dim result As Double

        ' Only forward with a positive speed can return -1. A negative speed falls into the Else
        ' branch even when the direction is 1.
        If direction = 1 AndAlso newSpeed > 0 Then
            If IsForwardInhibited() Then
                result = 0
            Else
                ValidBeginChangeSpeedAction(direction, newSpeed)
                result = -1
            End If
        Else
            ' Both checks can fire. Direction 0 with speed 0.0005 is above zero but within 0.001
            ' of it, so it ends in StoppedState.
            If direction = 0 AndAlso newSpeed > 0 Then
                SetMotorState(ManualMotionTrait.ReverseState)
            End If
            If Doubles.AreEqual(newSpeed, 0, 0.001) Or direction = -1 Then
                SetMotorState(ManualMotionTrait.StoppedState)
            End If
            result = 0
        End If

        Return result
    End Function


    ''' <summary>
    ''' Return the appropriate move command, or false if can't move
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function GetJogMessage(direction As Integer, newSpeed As Double) As String

        If direction = 1 AndAlso newSpeed > 0 Then
            If IsForwardInhibited() Then
                ' CStr(False) yields the string "False", which is what callers receive when
                ' forward motion is inhibited.
                Return CStr(False)
            End If
            Return ManualMotionTrait.GetChangeSpeedMessage(direction, newSpeed)
        ElseIf direction = 0 AndAlso newSpeed > 0 Then
            SetMotorState(ManualMotionTrait.ReverseState)
        End If
        If Doubles.AreEqual(newSpeed, 0, 0.001) Or direction = -1 Then
            SetMotorState(ManualMotionTrait.StoppedState)
        End If

        ' Nothing is returned for every request that is not forward, after any state change above.
        Return Nothing

    End Function

    Protected Sub EndChangeSpeed()
        ManualMotionTrait.EndChangeSpeed()
    End Sub

    ''' <summary>
    ''' The trait abort runs before the state transition, so the stop is issued while still in the
    ''' motion state.
    ''' </summary>
    Protected Sub AbortMotion()
        ManualMotionTrait.AbortMotion()
        'Transition to fault state if necessary.
        TransitionToIdleOrFaulted()
    End Sub


    ''' <summary>
    ''' Called if there are no active inhibits, override as need be to send a begin
    ''' message to the hardware. Meant to be an empty extension point
    ''' </summary>
    ''' <param name="direction"></param>
    ''' <param name="newSpeed"></param>
    ''' <remarks></remarks>
    Protected Overridable Overloads Sub ValidBeginChangeSpeedAction(direction As Integer,
                                                                    newSpeed As Double)
        ManualMotionTrait.BeginChangeSpeed(direction, newSpeed)
    End Sub

End Class

End Namespace
