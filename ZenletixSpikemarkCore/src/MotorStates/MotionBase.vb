Namespace MotorStates

''' <summary>
''' State base class for all non-idle and non-faulted states
''' Wanted to implement a class to handle the three different speed
''' change actions, but you can't because with VB you can't have a
''' derived function of two input args call a base class version with
''' only one arg.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class MotionBase
    Inherits MotorState

    Public Sub New(motor As Motor)
        MyBase.New(motor)
    End Sub

    ''' <summary>
    ''' Slows down and stops the axis
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub BeginSoftStop()
        'Immediately pull the speed down to DefaultSpeed
        MyBase.BeginSoftStop()
        ' The base soft stop runs before the state changes, so the speed drop is issued while
        ' still in the motion state.
        SetMotorState(MotorState.MotorStateEnum.SoftStopping)
    End Sub

    ''' <summary>
    ''' Transitions to faulted if any faults
    ''' are present, or idle
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub TransitionToIdleOrFaulted()

        ' Priority is forward interlock, reverse interlock, forward limit, reverse limit, then a
        ' nonzero GroupStatus. Idle is chosen only when none of these apply.
        If _motor.Faults.FwdInterlock = Stagehand.SwitchState.Activated Then
            SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
        ElseIf _motor.Faults.RevInterlock = Stagehand.SwitchState.Activated Then
            SetMotorState(MotorState.MotorStateEnum.RevInterlock)
        ElseIf _motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated Then
            SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
        ElseIf _motor.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated Then
            SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
        ElseIf _motor.GroupStatus <> 0 Then
            SetMotorState(MotorState.MotorStateEnum.GroupError)
        Else
            SetMotorState(MotorState.MotorStateEnum.Idle)
        End If

    End Sub


End Class

End Namespace
