' Idle state with only the reverse limit engaged. Adding the forward limit moves to the
' both-limits state, and clearing the reverse limit returns to plain Idle.
Namespace Simulation.Stagehand.Motor.States
Friend Class IdleRevLimit
    Inherits Idle
    Public Sub New(motorSim As MotorSim)
        MyBase.New(motorSim)
    End Sub

    Public Overrides Function LimitStatus(params As String()) As String
        Return StagehandSim.GenerateResponse(MotorOpcodes.LIMIT_STATUS, Stagehand.LimitStatus.REV_LIMIT)
    End Function

    Public Overrides Sub ActivateFwdLimit()
        _motorSim.State = New IdleBothLimits(_motorSim)
    End Sub

    ''' <summary>
    ''' The reverse limit is already active, so a repeat activation is ignored.
    ''' </summary>
    Public Overrides Sub ActivateRevLimit()
    End Sub

    Public Overrides Sub DeactivateFwdLimit()
    End Sub

    Public Overrides Sub DeactivateRevLimit()
        _motorSim.State = New Idle(_motorSim)
    End Sub
End Class
End Namespace
