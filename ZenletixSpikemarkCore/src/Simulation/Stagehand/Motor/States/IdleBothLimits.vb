' Idle state with both limit switches engaged. Clearing one limit drops to the idle state for the
' limit still held, and repeat activations are ignored.
Namespace Simulation.Stagehand.Motor.States
Friend Class IdleBothLimits
    Inherits Idle

    Public Sub New(motorSim As MotorSim)
        MyBase.New(motorSim)
    End Sub

    Public Overrides Function LimitStatus(params As String()) As String
        Return StagehandSim.GenerateResponse(MotorOpcodes.LIMIT_STATUS, Stagehand.LimitStatus.FWD_AND_REV_LIMITS)
    End Function

    Public Overrides Sub ActivateFwdLimit()
    End Sub

    Public Overrides Sub ActivateRevLimit()
    End Sub

    ''' <summary>
    ''' The reverse limit is still active, so the state keeps only that one.
    ''' </summary>
    Public Overrides Sub DeactivateFwdLimit()
        _motorSim.State = New IdleRevLimit(_motorSim)
    End Sub

    Public Overrides Sub DeactivateRevLimit()
        _motorSim.State = New IdleFwdLimit(_motorSim)
    End Sub
End Class
End Namespace
