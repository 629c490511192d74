' Manual-mode state for forward motion. A speed value above 128 means forward, below 128 means
' reverse and exactly 128 means stop.
Namespace Simulation.Stagehand.Motor.States
Public Class ManualFwd
    Inherits ManualBase
    Public Sub New(motorSim As MotorSim)
        MyBase.New(motorSim)
    End Sub

    Public Overrides Function SetManualSpeed(params As String()) As String
        Dim speed As Integer = ParseSpeed(params(2))
        If speed > 128 Then
            SetMotorSpeed(speed)
            Return StagehandSim.GenerateResponse(MotorOpcodes.SET_MANUAL_SPEED, Stagehand.ErrorCode.NONE)
        ElseIf speed < 128 Then
            _motorSim.State = New ManualRev(_motorSim)
        Else
            _motorSim.State = New ManualStopped(_motorSim)
        End If

        ' This line is reached only after the state has changed, and the new state handles the
        ' same request. For example, 100 goes to ManualRev, which applies the speed and answers.
        Return _motorSim.State.SetManualSpeed(params)
    End Function

    Public Overrides Function IsSLZAbort() As Integer
        Return CheckForwardSLZAbort()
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
