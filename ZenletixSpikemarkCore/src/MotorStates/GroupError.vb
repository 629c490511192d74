Namespace MotorStates
''' <summary>
''' Group fault state, entered for example by TransitionToIdleOrFaulted when GroupStatus is nonzero.
''' Each handled request drops to Idle and is replayed there.
''' </summary>
Public Class GroupError
    Inherits MotorState


    Public Sub New(motor As Motor)

        MyBase.New(motor)

    End Sub

    Public Overrides ReadOnly Property IsFaulted As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub BeginLoadMovement(move As Movements.Movement)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginLoadMovement(move)
    End Sub

    Public Overrides Sub BeginManualMode()
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginManualMode()
    End Sub

    ''' <summary>
    ''' Move the axis to the given position in linear units?
    ''' </summary>
    ''' <param name="position"></param>
    Public Overrides Sub BeginMoveToPosition(position As Double, Optional needsToSendAccel As Boolean = False)
        ' The caller's needsToSendAccel is forwarded to the replay from Idle.
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginMoveToPosition(position, needsToSendAccel)
    End Sub

    ''' <summary>
    ''' Load up the easy group jog if appropriate
    ''' </summary>
    ''' <param name="direction">"FRWD" or "RVRS"</param>
    ''' <param name="accel">False for "NAME", True for "FAST". Maps directly to an Enum on the SHC</param>
    Public Overrides Sub BeginGroupJog(direction As Integer, accel As Double)
        SetMotorState(MotorState.MotorStateEnum.Idle)
        _motor.State.BeginGroupJog(direction, accel)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "GroupError"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Group fault"
    End Function

End Class
End Namespace
