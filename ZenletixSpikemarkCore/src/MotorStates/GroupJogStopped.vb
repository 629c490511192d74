' Group-jog stopped state: a ManualGroupJogTrait supplies the target states and hardware actions
' used by ManualMotionStopBase, so a speed request that names a direction can switch to a
' group-jog running state, and an abort leads to idle or faulted.
Namespace MotorStates

Public Class GroupJogStopped
    Inherits ManualMotionStopBase

    ' Events, in groups as they appear on the Motor class

    Public Sub New(motor As Motor)
        MyBase.New(motor)
        MotionTrait = New MotorStates.MotionTraits.ManualGroupJogTrait(motor)
    End Sub

    Public Overrides Sub BeginChangeGroupJogSpeed(direction As Integer, newSpeed As Double)
        ' 0 means the base did not consume the request, so it is handed again to the motor's
        ' current state object.
        If (BeginChangeSpeed(direction, newSpeed) = 0) Then
            _motor.State.BeginChangeGroupJogSpeed(direction, newSpeed)
        End If
    End Sub

    Public Overrides Sub EndChangeGroupJogSpeed()
        EndChangeSpeed()
    End Sub

    Public Overrides Sub AbortGroupJog()
        AbortMotion()
    End Sub

    Protected Overrides Sub ValidBeginChangeSpeedAction(direction As Integer, newSpeed As Double)
        ' This intentionally does nothing
    End Sub

    Public Overrides ReadOnly Property StateName() As String
        Get
            Return "GroupJogStopped"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Group jog stopped"
    End Function

End Class

End Namespace
