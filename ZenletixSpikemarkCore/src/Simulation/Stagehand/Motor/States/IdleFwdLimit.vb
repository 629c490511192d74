' Idle state with only the forward limit engaged. A reverse activation moves to the both-limits
' state, and clearing the forward limit returns to plain Idle.
Namespace Simulation.Stagehand.Motor.States
Friend Class IdleFwdLimit
    Inherits Idle

    Public Sub New(motorSim As MotorSim)
        MyBase.New(motorSim)
    End Sub

    Public Overrides Function LimitStatus(params As String()) As String
        Return StagehandSim.GenerateResponse(MotorOpcodes.LIMIT_STATUS, Stagehand.LimitStatus.FWD_LIMIT)
    End Function

    Public Overrides Sub ActivateFwdLimit()
    End Sub

    Public Overrides Sub ActivateRevLimit()
        _motorSim.State = New IdleBothLimits(_motorSim)
    End Sub

    Public Overrides Sub DeactivateFwdLimit()
        _motorSim.State = New Idle(_motorSim)
    End Sub

    ''' <summary>
    ''' The reverse limit is not active here, so there is nothing to clear.
    ''' </summary>
    Public Overrides Sub DeactivateRevLimit()
    End Sub

    Public Overrides Function Kill(params As String()) As String
        Return StagehandSim.GenerateResponse(MotorOpcodes.KILL, Stagehand.ErrorCode.NONE)
    End Function
End Class
End Namespace
