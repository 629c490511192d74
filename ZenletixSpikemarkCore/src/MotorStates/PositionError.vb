' Faulted state entered after a position error abort. Every request it overrides (loading a
' movement, manual mode, move to position, group jog and velocity jog) first returns the motor to
' Idle. It then calls the same request on _motor.State, so the state that is current after the
' switch carries it out.
Namespace MotorStates
Public Class PositionError
    Inherits MotorState
    Sub New(ByVal motor As Motor)
        MyBase.New(motor)
    End Sub

    Public Overrides ReadOnly Property IsFaulted As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub BeginLoadMovement(ByVal move As Movements.Movement)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginLoadMovement(move)
    End Sub

    Public Overrides Sub BeginManualMode()
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginManualMode()
    End Sub

    Public Overrides Sub BeginMoveToPosition(ByVal position As Double, Optional ByVal needsToSendAccel As Boolean = False)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        ' needsToSendAccel is dropped here, and False is passed on whatever the caller supplied.
        _motor.State.BeginMoveToPosition(position, False)
    End Sub

    Public Overrides Sub BeginGroupJog(ByVal direction As Integer, ByVal accel As Double)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginGroupJog(direction, accel)
    End Sub


    Public Overrides Sub BeginVelocityJog(ByVal direction As Integer, ByVal accel As Double)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginVelocityJog(direction, accel)
    End Sub


    Public Overrides ReadOnly Property StateName As String
        Get
            Return "PositionError"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Position error abort"
    End Function
End Class

End Namespace
