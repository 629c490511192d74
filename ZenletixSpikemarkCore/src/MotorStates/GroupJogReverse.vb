' Motor state for a reverse group jog, set up with a group-jog trait. Speed changes, stops and
' aborts go through the helpers of ManualReverseMotionBase.
Imports Zenletix.Logging

Namespace MotorStates

Public Class GroupJogReverse
    Inherits ManualReverseMotionBase

    Public Sub New(motor As Motor)

        MyBase.New(motor)

        MotionTrait = New MotorStates.MotionTraits.ManualGroupJogTrait(motor)

    End Sub

    Public Overrides Sub BeginChangeGroupJogSpeed(direction As Integer, newSpeed As Double)
        ' A return of 0 passes the same request to whichever state _motor.State holds after
        ' BeginChangeSpeed has run.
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
    ''' Empty override of the base extension point, so this state adds no action of its own when a
    ''' speed change may proceed.
    ''' </summary>
    Protected Overrides Overloads Sub ValidBeginChangeSpeedAction(direction As Integer,
                                                                  newSpeed As Double)
    End Sub


    Public Overrides ReadOnly Property StateName As String
        Get
            Return "GroupJogReverse"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Group jog reverse"
    End Function

End Class
End Namespace
