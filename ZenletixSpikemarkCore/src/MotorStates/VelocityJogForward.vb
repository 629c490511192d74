' Velocity-jog forward state: it installs a ManualVelocityJogTrait in ManualMotionTrait and routes
' velocity-jog speed, end and abort requests to the shared helpers of ManualForwardMotionBase.
Namespace MotorStates

Public Class VelocityJogForward
    Inherits ManualForwardMotionBase

    Public Sub New(motor As Motor)
        MyBase.New(motor)
        ManualMotionTrait = New MotorStates.MotionTraits.ManualVelocityJogTrait(motor)
    End Sub

    Public Overrides Sub BeginChangeVelocityJogSpeed(direction As Integer, newSpeed As Double)
        ' A result of 0 means the request was not consumed here, so it is given to the motor's
        ' current state object.
        If (BeginChangeSpeed(direction, newSpeed) = 0) Then
            _motor.State.BeginChangeVelocityJogSpeed(direction, newSpeed)
        End If
    End Sub

    Public Overrides Sub EndChangeVelocityJogSpeed()
        EndChangeSpeed()
    End Sub

    Public Overrides Sub AbortVelocityJog()
        AbortMotion()
    End Sub

    ' State related

    Public Overrides ReadOnly Property StateName() As String
        Get
            Return "VelocityJogForward"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Velocity jog forward"
    End Function

End Class

End Namespace
