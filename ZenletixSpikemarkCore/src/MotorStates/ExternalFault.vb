' Faulted motor state for an activated external fault input. When that input changes to anything
' other than Activated, the base class chooses the state to fall back to.
Namespace MotorStates
Public Class ExternalFault
    Inherits FaultedStateBase

    Public Sub New(motor As Motor)

        MyBase.New(motor)

    End Sub


    Public Overrides Sub ExternalFaultChanged()
        If _motor.Faults.ExternalFault <> Stagehand.SwitchState.Activated Then
            FallBackToFaultedOrIdle(Me)
        End If
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "ExternalFault"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "External fault abort"
    End Function


End Class
End Namespace
