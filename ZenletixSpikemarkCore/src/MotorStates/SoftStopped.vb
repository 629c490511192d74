' Soft-stopped state of a motor, which gives way to Idle on loading a movement or on entering
' manual mode. It calls SetMotorState with Idle, then forwards the same call through _motor.State.
' ToString reports the Guid of the motor's current movement.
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
    Public Overrides Sub BeginLoadMovement(movement As Movements.Movement)
        ' The forward on the next line goes through _motor.State, so it reaches whatever state
        ' this call leaves installed, not this SoftStopped object.
        SetMotorState(MotorStateEnum.Idle)
        _motor.State.BeginLoadMovement(movement)
    End Sub

    Public Overrides Sub BeginManualMode()
        SetMotorState(MotorStateEnum.Idle)
        _motor.State.BeginManualMode()
    End Sub

    Public Overrides Function ToString() As String
        ' CurrentMovement must not be Nothing here, because its Guid is read directly.
        Return "Stopped cue : " + _motor.CurrentMovement.Guid.ToString()
    End Function

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "SoftStopped"
        End Get
    End Property
#End Region

End Class
End Namespace
