Namespace MotorStates

''' <summary>
''' Base for forward-moving states. Only forward limit and forward interlock inputs abort the
''' motion; reverse-side inputs are ignored.
''' </summary>
Public MustInherit Class ForwardMotionBase
    Inherits MotionBase
    Public Sub New(motor As Motor)

        MyBase.New(motor)

    End Sub


    ''' <summary>
    ''' Returns true if a forward inhibit was triggered because of a forward limit
    ''' switch or forward interlock, and sets the appropriate state
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function IsForwardInhibited() As Boolean
        ' The limit switch is checked first, so when both are active the state becomes
        ' ForwardLimit, not FwdInterlock.
        If (_motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
            Return True
        ElseIf (_motor.Faults.FwdInterlock = Stagehand.SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.FwdInterlock)
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Sub LimitSwitchesChanged()
        'If a forward limit is triggered, abort any move underway
        If _motor.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated Then
            Me.SetMotorState(MotorState.MotorStateEnum.ForwardLimit)
        End If
        'If a reverse limit switch is triggered, don't abort. Because why
        'hurt a limit switch when it's tripped? After all, it's already hurt.
    End Sub

    ''' <summary>
    ''' A reverse interlock cannot stop forward motion, so it is ignored here.
    ''' </summary>
    Public Overrides Sub RevInterlockChanged()
        'Nothing to do here though.
    End Sub

End Class

End Namespace
