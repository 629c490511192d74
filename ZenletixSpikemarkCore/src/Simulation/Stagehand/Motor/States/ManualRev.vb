' Manual-mode state for reverse motion. Speeds below 128 are applied here, while 128 or higher
' hands control to the stopped or forward state.
Namespace Simulation.Stagehand.Motor.States

Public Class ManualRev
    Inherits ManualBase

    Public Sub New(motorSim As MotorSim)
        MyBase.New(motorSim)
    End Sub

    Public Overrides Function SetManualSpeed(params As String()) As String
        Dim speed As Integer = ParseSpeed(params(2))
        If speed > 128 Then
            _motorSim.State = New ManualFwd(_motorSim)
        ElseIf speed < 128 Then
            SetMotorSpeed(speed)
            Return StagehandSim.GenerateResponse(MotorOpcodes.SET_MANUAL_SPEED, Stagehand.ErrorCode.NONE)
        Else
            _motorSim.State = New ManualStopped(_motorSim)
        End If
        ' This line is reached only after the state has changed, and the new state processes the
        ' same params. For example, 200 goes to ManualFwd, which sets the speed and answers.
        Return _motorSim.State.SetManualSpeed(params)
    End Function

    Public Overrides Function IsSLZAbort() As Integer
        Return CheckReverseSLZAbort()
    End Function

    Public Overrides Sub ActivateFwdLimit()
    End Sub

    Public Overrides Sub ActivateRevLimit()
    End Sub

    Public Overrides Sub DeactivateFwdLimit()
    End Sub

    Public Overrides Sub DeactivateRevLimit()
    End Sub
End Class
End Namespace
