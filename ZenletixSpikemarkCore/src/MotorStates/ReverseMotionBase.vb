' Base for states moving in reverse, which switch to a reverse-limit or reverse-interlock state
' when those inputs activate and ignore forward-interlock changes.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.Stagehand

Namespace MotorStates

Public MustInherit Class ReverseMotionBase
    Inherits MotionBase

    Public Sub New(motor As Motor)
        MyBase.New(motor)
    End Sub

    Protected Function IsReverseInhibited() As Boolean
        ' The limit switch is checked first, so with both active the state becomes ReverseLimit;
        ' True tells callers to drop the reverse request.
        If (_motor.Faults.RevLimitSwitch = SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
            Return True
        ElseIf (_motor.Faults.RevInterlock = SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.RevInterlock)
            Return True
        End If
        Return False
    End Function

    Public Overrides Sub LimitSwitchesChanged()
        If (_motor.Faults.RevLimitSwitch = SwitchState.Activated) Then
            SetMotorState(MotorState.MotorStateEnum.ReverseLimit)
        End If
    End Sub

    Public Overrides Sub FwdInterlockChanged()
        ' This intentionally does nothing
    End Sub

End Class

End Namespace
