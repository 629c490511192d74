' Manual-mode state with the motor at rest. It reports zero speed and hands any non-neutral speed
' request to the matching direction state.
Namespace Simulation.Stagehand.Motor.States

Public Class ManualStopped
    Inherits ManualBase
    Public Sub New(motorSim As MotorSim)
        MyBase.New(motorSim)
    End Sub

    Public Overrides Function SetManualSpeed(requestParams() As String) As String
        Dim speed As Integer = ParseSpeed(requestParams(2))
        ' Above 128 is forward and below is reverse. The direction state is installed first so
        ' that it receives and applies the same request.
        If speed > 128 Then
            _motorSim.State = New ManualFwd(_motorSim)
            Return _motorSim.State.SetManualSpeed(requestParams)
        ElseIf speed < 128 Then
            _motorSim.State = New ManualRev(_motorSim)
            Return _motorSim.State.SetManualSpeed(requestParams)
        Else
            ' 128 is the neutral value, and it is stored so that the speed stays at stop.
            _speed = 128
            Return StagehandSim.GenerateResponse(MotorOpcodes.SET_MANUAL_SPEED, Stagehand.ErrorCode.NONE)
        End If
    End Function

    Public Overrides Function GetSpeed() As Double
        Return 0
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
