' Faulted motor state for an encoder error. It leaves only when the position no longer reports an
' encoder error, handing the next state to the base class. An auto-mode request is still sent to
' the hardware, after which the motor is killed and disabled.
Namespace MotorStates
Public Class EncoderErrorFault
    Inherits FaultedStateBase

    Public Sub New(motor As Motor)

        MyBase.New(motor)

    End Sub

    Public Overrides Sub BeginAutoMode()
        'Pass the request through, so we don't get stuck in this plugged in state.
        _motor.Connection.IssueRequestNow(MotorOpcodes.AUTO_MODE & ",1")
        KillAndDisableMotor()
    End Sub

    Public Overrides Sub EncoderError()
        If _motor.Position.IsEncoderError = False Then
            FallBackToFaultedOrIdle(Me)
        End If
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "EncoderError"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Encoder Error Abort"
    End Function


End Class
End Namespace
