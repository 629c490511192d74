' Models a stopped motor with no limit switch engaged. It answers the limit, home, abort and kill
' queries, and it moves to a limit-aware idle state when a limit switch becomes active.
Namespace Simulation.Stagehand.Motor.States
Public Class Idle
    Inherits StateBase

    Public Sub New(motorSim As MotorSim)
        MyBase.New(motorSim)
    End Sub
    Public Overrides Function LimitStatus(params As String()) As String
        Return StagehandSim.GenerateResponse(MotorOpcodes.LIMIT_STATUS, Stagehand.LimitStatus.NO_LIMITS)
    End Function

    Public Overrides Function DefineHome(commands As String()) As String
        ' commands(2) holds the new home position; a missing or non-numeric field throws from the
        ' array index or from Double.Parse.
        Dim pos As Double = Double.Parse(commands(2))
        _motorSim.ResetPosition(pos)
        Return MotorOpcodes.DEFINE_HOME & ",0"
    End Function

    Public Overrides Function IsSLZAbort() As Integer
        Return If(_motorSim.WasSLZAbort, Stagehand.BooleanStatus.YES, Stagehand.BooleanStatus.NO)
    End Function

    Public Overrides Sub ActivateRevLimit()
        _motorSim.State = New IdleRevLimit(_motorSim)
    End Sub

    ''' <summary>
    ''' The reverse limit is already clear in this state, so nothing changes.
    ''' </summary>
    Public Overrides Sub DeactivateRevLimit()
    End Sub

    Public Overrides Sub ActivateFwdLimit()
        _motorSim.State = New IdleFwdLimit(_motorSim)
    End Sub

    Public Overrides Sub DeactivateFwdLimit()
    End Sub

    Public Overrides Function Kill(params As String()) As String
        Return StagehandSim.GenerateResponse(MotorOpcodes.KILL, Stagehand.ErrorCode.NONE)
    End Function
End Class
End Namespace
