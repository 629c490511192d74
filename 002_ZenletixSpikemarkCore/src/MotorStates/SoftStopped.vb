Option Explicit On
Option Strict On
Namespace MotorStates
Public Class SoftStopped
    Inherits MotorState

#Region "Constructor"
    Public Sub New(motor As Motor)
        MyBase.New(motor)
    End Sub
#End Region

#Region ""
    Public Overrides Sub BeginLoadMovement(movement As Movement)
        ' Idle is set first so the Idle state handles the forwarded request.
        SetMotorState(Motor.MotorStateEnum.Idle)
        _motor.MotorState.BeginLoadMovement(movement)
    End Sub

    Public Overrides Sub BeginManualMode()
        SetMotorState(Motor.MotorStateEnum.Idle)
        _motor.MotorState.BeginManualMode()
    End Sub

    Public Overrides Function ToString() As String
        ' CurrentMovement must not be Nothing here, because its ID is read directly.
        Return "Stopped cue : " + _motor.CurrentMovement.ID.ToString()
    End Function
#End Region

End Class
End Namespace
