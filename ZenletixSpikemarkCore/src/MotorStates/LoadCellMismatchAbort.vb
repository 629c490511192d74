' Faulted state entered on a load-cell mismatch: a request for auto mode sends the auto-mode
' request and then kills and disables the motor, and the state is left only once the load cell no
' longer reports a mismatch.
Imports ZENLETIX.Common
Imports ZENLETIX.Logging

Namespace MotorStates

Public Class LoadCellMismatchAbort
    Inherits FaultedStateBase

    Public Sub New(motor As Motor)
        MyBase.New(motor)
    End Sub

    Public Overrides Sub BeginAutoMode()
        _motor.Connection.IssueRequestNow(MotorOpcodes.AUTO_MODE & ",1")
        KillAndDisableMotor()
    End Sub

    Public Overrides Sub LoadCellMismatch()
        If Not (_motor.LoadCell.LoadCellIsMismatched) Then
            FallBackToFaultedOrIdle(Me)
        End If
    End Sub

    Public Overrides ReadOnly Property StateName() As String
        Get
            Return "LoadCellMismatch"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "Load cell mismatch abort"
    End Function

End Class

End Namespace
