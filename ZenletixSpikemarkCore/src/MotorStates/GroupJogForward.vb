' Motor state for a forward group jog. It plugs in a group-jog trait, which does the speed-change,
' stop and abort work inherited from ManualForwardMotionBase.
Namespace MotorStates
Public Class GroupJogForward
    Inherits ManualForwardMotionBase

    Public Sub New(motor As Motor)

        MyBase.New(motor)

        ManualMotionTrait = New MotorStates.MotionTraits.ManualGroupJogTrait(motor)

    End Sub

    Public Overrides Sub BeginChangeGroupJogSpeed(direction As Integer, newSpeed As Double)
        ' A result of 0 means the base checked or switched the state instead of running the speed
        ' change, so the request is replayed on the now-current state.
        If BeginChangeSpeed(direction, newSpeed) = 0 Then
            _motor.State.BeginChangeGroupJogSpeed(direction, newSpeed)
        End If
    End Sub

    Public Overrides Sub EndChangeGroupJogSpeed()
        EndChangeSpeed()
    End Sub

    Public Overrides Sub AbortGroupJog()
        AbortMotion()
    End Sub

    ''' <summary>
    ''' Empty override, so an uninhibited forward speed change adds no action here.
    ''' </summary>
    Protected Overrides Overloads Sub ValidBeginChangeSpeedAction(direction As Integer,
                                                                  newSpeed As Double)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "GroupJogForward"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Group jog forward"
    End Function

End Class
End Namespace
