' Faulted motor state for a speed-limited-zone mismatch. It leaves once the speed no longer
' reports a mismatch, and the base class then picks the next state. An auto-mode request is still
' passed to the hardware before the motor is killed and disabled.
Namespace MotorStates
Public Class SpeedLimitedZoneMismatch
    Inherits FaultedStateBase

    Public Sub New(motor As Motor)

        MyBase.New(motor)

    End Sub

    Public Overrides Sub BeginAutoMode()
        'Pass the request through, so we don't get stuck in this plugged in state.
        _motor.Connection.IssueRequestNow(MotorOpcodes.AUTO_MODE & ",1")
        KillAndDisableMotor()
    End Sub

    Public Overrides Sub SLZMismatch()
        ' Re-evaluated only when a mismatch notification arrives, not on other input changes.
        If _motor.Speed.SLZMismatch = False Then
            FallBackToFaultedOrIdle(Me)
        End If
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "SpeedLimitedZoneMismatch"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Speed limited zone mismatch abort"
    End Function


End Class
End Namespace
